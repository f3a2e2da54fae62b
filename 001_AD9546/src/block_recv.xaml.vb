' Receiver block that renders into its canvas and shows an arrow cursor over its body.
Imports System.Windows.Input

Public Class block_recv
    Inherits baseRecv

    Public Sub New()
        InitializeComponent()

        Me.RenderView(MainCanvas)
        block.Cursor = Cursors.Arrow

    End Sub
End Class
