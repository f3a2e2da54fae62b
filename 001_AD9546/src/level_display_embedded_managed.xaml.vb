''' <summary>
''' Renders its view, then records the first net_io of carrier and embedded as linked nets.
''' </summary>
Public Class level_display_embedded_managed
    Inherits baseLevel

    Public Sub New()
        InitializeComponent()
        RenderView()
        _linkedcnets = New List(Of Object)
        _linkedcnets.Add(carrier.net_io(0))
        _linkedcnets.Add(embedded.net_io(0))
    End Sub

End Class
