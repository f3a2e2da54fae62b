Imports System.Windows

''' <summary>
''' Read-only divider block, drawn onto the MainCanvas declared in the XAML.
''' </summary>
Public Class block_divider_set_read_only
    Inherits baseDividerSetReadOnly

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)

    End Sub

End Class
