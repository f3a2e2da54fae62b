' PFD block whose constructor builds the visual and renders it into MainCanvas.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class block_pfd
    Inherits basePfd

    Public Sub New()
        InitializeComponent()

        Me.RenderView(MainCanvas)
    End Sub

End Class
