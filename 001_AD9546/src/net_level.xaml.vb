' Passes power changes to a linked level block and ignores frequency updates.
Imports System.Windows.Controls

Public Class net_level
    Inherits baseNet

    Public _index As UInt16 = 0
    Public block As baseLevel
#Region "constructor"     
    Public Sub New()
        InitializeComponent()
        Me.RenderView(MainCanvas)
    End Sub
#End Region

#Region "functions"

    Public Overrides Sub Frequency(ByVal _fin As Double)
    End Sub

    Public Overrides Sub PowerState(ByVal _pwr As Object)
        ' block must be assigned before any power change; its override flag is set to the inverse
        ' of the power state.
        block._power_override = Not _pwr
        block.PowerState(_pwr)
    End Sub

#End Region

End Class
