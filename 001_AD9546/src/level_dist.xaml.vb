''' <summary>
''' Labels the three outputs A, B and C, giving each one's buffer two pin labels, then lists the
''' outputs and each output's first net in _outs and _linkedcnets, both in A, B, C order.
''' </summary>
Public Class level_dist0
    Inherits baseLevelDistAD9546
    Sub New()
        InitializeComponent()
        outa.buffer0._ChannelLabel = "A"
        outa.buffer0._pinLabel = New String() {"11", "12"}

        outb.buffer0._ChannelLabel = "B"
        outb.buffer0._pinLabel = New String() {"14", "15"}

        outc.buffer0._ChannelLabel = "C"
        outc.buffer0._pinLabel = New String() {"17", "18"}

        _outs = New List(Of level_out_ad9546) From {outa, outb, outc}
        _linkedcnets = New List(Of Object) From {outa.net_io(0), outb.net_io(0), outc.net_io(0)}
    End Sub
End Class
