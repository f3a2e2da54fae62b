' Makes the base divider's value box display-only, with no typing, focus or text cursor.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class baseDividerSetReadOnly
    Inherits baseDivider


    Protected Overrides Sub RenderView(cv As Canvas)
        MyBase.RenderView(cv)

        divEntry.IsReadOnly = True
        divEntry.Focusable = False
        divEntry.Cursor = Cursors.Arrow
    End Sub

End Class
