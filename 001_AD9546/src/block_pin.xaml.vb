''' <summary>
''' Pin block whose constructor builds the visual and renders it into MainCanvas.
''' </summary>
Public Class block_pin
    Inherits basePin

    Public Sub New()
        InitializeComponent()

        Me.RenderView(MainCanvas)

    End Sub
End Class
