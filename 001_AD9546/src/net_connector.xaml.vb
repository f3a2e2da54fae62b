Imports System.Windows
Imports System.Windows.Controls

Public Class net_connector
    Inherits baseNet
    Public _index As UShort = 0
    Public block As baseBlock

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' MainCanvas is assigned only inside InitializeComponent, so this call must come after it.
        RenderView(MainCanvas)
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Overrides Sub Frequency(ByVal _fin As Double)
        block.Frequency(_fin, _index)
    End Sub
    Public Overrides Sub PowerState(ByVal _pwr As Object)
        ' Set before the block's PowerState runs, holding the inverse of the requested state.
        block._power_override = CBool(Not _pwr)
        block.PowerState(CBool(_pwr))
    End Sub

End Class
