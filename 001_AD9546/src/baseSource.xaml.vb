Partial Public Class block_source
    Inherits baseSource

    Public Sub New()
        ' _text is set before the view is rendered.
        _text = {"Int Sys" & vbCr & "  Ref", ""} 'Input label.

        ' This call is required by the designer.
        InitializeComponent()

        ' Must follow InitializeComponent, since MainCanvas exists only after it.
        Me.RenderView(MainCanvas)

    End Sub

End Class
