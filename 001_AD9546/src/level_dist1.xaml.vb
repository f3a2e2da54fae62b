' Labels output A with pins 25 and 26 and output B with pins 22 and 23, then registers both
' outputs and the first net_io of each in _outs and _linkedcnets.
Imports System.Windows.Controls

Public Class level_dist1
    Inherits baseLevelDistAD9546

    Public Sub New()
        InitializeComponent()
        outa.buffer0._ChannelLabel = "A"
        outa.buffer0._pinLabel = {"25", "26"}

        outb.buffer0._ChannelLabel = "B"
        outb.buffer0._pinLabel = {"22", "23"}
        _outs = New List(Of level_out_ad9546)
        _outs.Add(outa)
        _outs.Add(outb)
        _linkedcnets = New List(Of Object)
        _linkedcnets.Add(outa.net_io(0))
        _linkedcnets.Add(outb.net_io(0))
    End Sub

End Class
