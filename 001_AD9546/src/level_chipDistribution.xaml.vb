''' <summary>
''' Builds one reference-input channel view whose receiver, two pins and divider are tied to a
''' shared RefPrimaryManager. The constructor links the nets after the view is built. SetManager
''' registers the divider with the manager and routes the manager's enable events to the blocks. It
''' also binds the visibility of secondary_pin to the manager's Differential property. Error events
''' are routed only when the channel is not secondary. Clicking the receiver toggles an enable in
''' the manager.
''' </summary>
Public Class level_refChannel
    Inherits baseLevel
    Dim Manager As RefPrimaryManager
    Dim _secondary As Boolean = False
    Public Sub New()
        MyBase.New()

        ' The named child elements used below exist only after InitializeComponent, so the linking
        ' has to come after it.
        Me.InitializeComponent()

        Call RenderView()

        ' Link nets
        receiver._linkedgnets.Add(net)
        receiver._linkedgnets.Add(netp)
        receiver._linkedgnets.Add(netn)

        ' Link pins
        For Each c In {channel_divider.net_io(0), pinp.net_io(0), pinn.net_io(0)}
            ' These are appended to whatever the receiver's connected-net list already holds, so
            ' earlier entries are kept.
            receiver._linkedcnets.Add(c)
        Next


    End Sub

    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)
        ' There is no explicit cast, so mgmt must really be a RefPrimaryManager or this conversion
        ' fails at run time.
        Me.Manager = mgmt
        Manager.AddDividerReference(channel_divider)
        AddHandler Manager.EnableChanged, AddressOf pinp.EnableChanged
        ' The negative pin follows DifferentialEnableChanged, while the positive pin and the
        ' receiver follow the general EnableChanged.
        AddHandler Manager.DifferentialEnableChanged, AddressOf pinn.EnableChanged
        AddHandler Manager.EnableChanged, AddressOf receiver.EnableChanged

        ' Differential on the manager drives the visibility of secondary_pin through the
        ' converter, so the view follows later changes without further code.
        Dim binder As New Binding("Differential")
        binder.Converter = New EnableToCollapsedVisibilityConverter
        binder.Source = Manager
        secondary_pin.SetBinding(UIElement.VisibilityProperty, binder)


        ' IsSecondary is read only here, so it must be set before SetManager. A secondary channel
        ' gets no InputErrorChanged handlers on its receiver, its pins or their linked nets.
        If Not IsSecondary Then
            For Each obj In {receiver, pinn, pinp}
                AddHandler Manager.InputErrorChanged, AddressOf CType(obj, baseBlock).ErrorChanged
                For Each net As net_generic In CType(obj, baseBlock)._linkedgnets
                    AddHandler Manager.InputErrorChanged, AddressOf net.ErrorChanged
                Next
            Next
        End If
    End Sub

    Public Sub updatePinLabels(strN As String, strP As String)
        pinn._pinLabel = strN
        pinp._pinLabel = strP
    End Sub


    ''' <summary>
    ''' The position of this channel within its source level, as the layout gives it.
    ''' </summary>
    Public Property ChannelIndex As UShort
    Public Property IsSecondary As Boolean
        Get
            Return _secondary
        End Get
        Set(value As Boolean)
            _secondary = value
            Me.NotifyPropertyChanged("IsSecondary")
        End Set
    End Property

    Public Property RefName As String
        Get
            Return receiver.RefName
        End Get
        Set(value As String)


            receiver.RefName = value

        End Set
    End Property

    Public Property Positive_PinLabel As String
        Get
            Return pinp._pinLabel
        End Get
        Set(value As String)

            pinp._pinLabel = value

        End Set
    End Property

    Public Property Negative_PinLabel As String
        Get
            Return pinn._pinLabel
        End Get
        Set(value As String)

            pinn._pinLabel = value

        End Set
    End Property

    Private Sub _click() Handles receiver.Clicked
        ' With Ctrl held and HasExtTagging set, the click toggles Demod instead of the manager
        ' itself. The non-short-circuit And evaluates both operands.
        If My.Computer.Keyboard.CtrlKeyDown And HasExtTagging Then
            Manager.Demod.ToggleEnable()
        Else
            Manager.ToggleEnable()
        End If


    End Sub
End Class
