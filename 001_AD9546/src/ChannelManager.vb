' Groups the managers for one clock channel: a DPLL, an APLL and up to three distribution
' channels, each added to Children. Frequencies are passed downstream by events. The DPLL's NCO
' frequency becomes the APLL's user frequency. The APLL's VCO frequency, halved, becomes every
' distribution channel's user frequency. Driver-enable changes from the distribution channels are
' folded into the single AnyDistChannelEnabled flag that the UI binds to.
Imports DortaTor.Memory
Imports System.Math
Imports DortaTor.Memory.Wpf

Public Class ChannelManager
    Inherits BaseManager

    Protected apiRef As channelContainer
    Public Dpll As DpllManager
    Public Apll As ApllManager
    Public DistChannels As New List(Of DistributionChannelManager)

    Private _AnyDistChannelEnabled As Boolean = 0
    Public Property AnyDistChannelEnabled As Boolean

        Get
            Return _AnyDistChannelEnabled
        End Get
        Set(value As Boolean)
            _AnyDistChannelEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Handlers are attached only after all children exist, so the frequency handlers can reach
    ''' Apll and DistChannels.
    ''' </summary>
    Sub New(ByRef chRef As channelContainer, ByRef chip As Container)


        'Need to connect events for update
        apiRef = chRef
        chipRef = chip

        Dpll = New DpllManager(apiRef)
        Children.Add(Dpll)

        Apll = New ApllManager(apiRef, chipRef)
        Children.Add(Apll)

        Dim distChannel As DistributionChannelManager
        For i = 0 To 2
            ' Channel i is probed on the even divider entries 0, 2 and 4. It is created only when
            ' that entry's dist_ctrl_drv_a_pd field exists, so DistChannels may hold fewer than
            ' three channels.
            If apiRef.distribution.divider(i * 2).dist_ctrl_drv_a_pd.Exists Then
                distChannel = New DistributionChannelManager(apiRef, i)
                DistChannels.Add(distChannel)
                AddHandler distChannel.DriverEnableUpdated, AddressOf DistChannelEnableChanged
                Children.Add(distChannel)
            End If
        Next

        AddHandler Dpll.NcoFrequencyChanged, AddressOf DpllNcoFrequencyChanged
        AddHandler Apll.VcoFrequencyChanged, AddressOf ApllVcoFrequencyChanged

        ConfigureEventDictionary()
        InitializeEvents()

    End Sub

    ''' <summary>
    ''' A true state sets the flag directly. A false state recomputes it as the OR of every
    ''' channel's DriverEnable, and bindings are notified in both cases.
    ''' </summary>
    Private Sub DistChannelEnableChanged(state As Boolean)
        Dim anyDistChEnable As Boolean = state

        If state = False Then
            'Loop through all existing channels as there are two that are fixed at enabled and having one of those disbled with the
            'other ones enabled should not disable this UI portion
            For Each channel As DistributionChannelManager In DistChannels
                anyDistChEnable = anyDistChEnable Or channel.DriverEnable
            Next
        End If


        AnyDistChannelEnabled = anyDistChEnable
        NotifyPropertyChanged("AnyDistChannelEnabled")
    End Sub

    Protected Sub DpllNcoFrequencyChanged(fnco As Double)
        Apll.UserFreq = fnco
    End Sub

    Protected Sub ApllVcoFrequencyChanged(fvco As Double)
        For Each channel As DistributionChannelManager In DistChannels
            ' Example: a 2.4 GHz VCO gives each distribution channel a 1.2 GHz user frequency.
            channel.UserFreq = fvco / 2
        Next
    End Sub

End Class
