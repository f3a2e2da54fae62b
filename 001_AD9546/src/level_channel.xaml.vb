' Shows one channel as an expandable view. The Channel setter pushes its number into the DPLL,
' APLL and summary distribution blocks. SetManager binds a ChannelManager and maps four buttons to
' child windows whose keys include the channel number. SetFrequencyLimits passes limits to the
' APLL, the DPLL and the channel's distribution block. The keys are built when SetManager runs, so
' Channel must be set before it.
Imports System.Windows
Class level_channel
    Inherits baseLevelExpanderUpdated

    Private Manager As ChannelManager
    Private _ch As UInt16 = 0
    #Region "constructors"
    ''' <summary>
    ''' Creates a new container and it's mappings
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView()
        ' Bindings in the markup resolve against this instance, so the Channel change notification
        ' reaches them.
        Me.DataContext = Me
        setEmbeddedStyle()
        ' Clicks on esc or on the collapsed header both toggle the collapsed state.
        AddHandler esc.MouseLeftButtonDown, AddressOf Toggle_collapsed
        AddHandler simple.MouseLeftButtonDown, AddressOf Toggle_collapsed
    End Sub
    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)
        Me.Manager = CType(mgmt, ChannelManager)
        summary.SetManager(Me.Manager)
        ' Add sub windows into child window dictionary
        Me.ChildWindowDictionary.Add(Me.btn_status_window, "channel_" + Me.Channel.ToString + "_status_channel_status_top")
        Me.ChildWindowDictionary.Add(Me.btn_dpll_settings, "channel_" + Me.Channel.ToString + "_dpll_settings_global")
        Me.ChildWindowDictionary.Add(Me.btn_apll_settings, "channel_" + Me.Channel.ToString + "_apll_apll_global")
        Me.ChildWindowDictionary.Add(Me.btn_dist_settings, "channel_" + Me.Channel.ToString + "_distribution_dist_settings")
        Me.InitializeChildWindowBehavior()
    End Sub
    Public Overrides Sub SetFrequencyLimits(ByVal limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)
        ' dist resolves to dist0 or dist1 from Channel, so only the current channel's distribution
        ' block gets the limits.
        For Each level As baseLevel In {Me.apll, Me.dpll, Me.dist}
            level.SetFrequencyLimits(limits)
        Next
    End Sub
#End Region
    Public Overridable Sub setEmbeddedStyle()
        Me.head.setOutlineColor(CType(Me.outline.Stroke, System.Windows.Media.SolidColorBrush))
        Me.esc.setOutlineColor(CType(Me.outline.Stroke, System.Windows.Media.SolidColorBrush))
        Me.head.setInlineColor(CType(Me.inline.Stroke, System.Windows.Media.SolidColorBrush))
        Me.esc.setInlineColor(CType(Me.inline.Stroke, System.Windows.Media.SolidColorBrush))
        Me.head.setBorderColor(CType(Me.expander.Stroke, System.Windows.Media.SolidColorBrush))
        Me.esc.setBorderColor(CType(Me.expander.Stroke, System.Windows.Media.SolidColorBrush))
    End Sub

    'channel property 
    Public Property Channel As UInt16
        Get
            Return Me._ch
        End Get
        Set(ByVal value As UInt16)
            Me._ch = value
            Me.dpll.Channel = Me._ch
            Me.apll.Channel = Me._ch
            Me.simple.Header = "Channel" + value.ToString
            Me.head.Title.Content = "Channel" + value.ToString
            ' Stacks collapsed headers 320 apart: channel 0 sits at top -170 and channel 1 at 150.
            Me.simple.Margin = New Thickness(0, -170 + 320 * value, 60, 0)
            Me.summary.Dist.Channel = Me._ch 'set channel property
            NotifyPropertyChanged("Channel")
        End Set
    End Property

    Public ReadOnly Property dist() As baseLevelDistAD9546
        'Get the correct distribution block for the selected channel
        Get
            ' Every channel other than 0 uses dist1.
            If Me.Channel = 0 Then
                Return Me.dist0
            Else
                Return Me.dist1
            End If
        End Get
    End Property
End Class
