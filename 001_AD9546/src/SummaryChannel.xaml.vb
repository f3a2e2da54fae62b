''' <summary>
''' Groups a channel's DPLL, APLL and distribution summaries, and SetManager passes the channel
''' manager, or its Dpll, to each of them.
''' </summary>
Public Class SummaryChannel
    Inherits SummaryBase
    Private Manager As ChannelManager
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub
    Public Sub SetManager(ByRef mgmt As ChannelManager)
        Manager = mgmt
        Me.Dpll.SetManager(Manager.Dpll)
        Me.Apll.SetManager(Manager)
        Me.Dist.SetManager(Manager)
    End Sub
End Class
