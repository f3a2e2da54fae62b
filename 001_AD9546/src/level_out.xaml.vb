Class level_out
    Inherits baseLevel

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        buffer0._pinLabel = {"5", "4"}
        RenderView()
        ' Links buffer0's and qa's first connectors as this level's connector nets.
        Me._linkedcnets = New List(Of Object)({Me.buffer0.net_io(0), Me.qa.net_io(0)})
    End Sub


End Class
