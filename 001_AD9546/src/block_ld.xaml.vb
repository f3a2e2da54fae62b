Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports System.Windows

Public Class block_ld
    Inherits baseLock

    Sub New()
        InitializeComponent()
        ' InitializeComponent must run first so MainCanvas exists.
        RenderView(MainCanvas)
    End Sub
End Class
