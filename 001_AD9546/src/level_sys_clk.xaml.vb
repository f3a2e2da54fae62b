' Builds the system clock panel as a chain of blocks that are wired together so that each block
' knows which connectors and nets it drives: pins, receiver, input divider, doubler, input mux,
' pfd, lf, osc, k and control. The constructor sets up these links, the expand and collapse
' clicks, and the settings-window map. SetManager must run next: it binds the blocks to a
' SystemClockManager, whose events push enable, divide, lock and error state into the blocks, and
' whose properties receive the user's edits. SetFrequencyLimits reads Manager.InputToolTip, so it
' depends on SetManager having been called first.
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for level_sys_clk.xaml
''' </summary>
Partial Public Class level_sys_clk : Inherits baseLevelExpanderUpdated

    ''' <summary>
    ''' Stays Nothing until SetManager runs, and the lambdas and SetFrequencyLimits read it.
    ''' </summary>
    Dim Manager As SystemClockManager

#Region "Construction"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView()

        Me.DataContext = Me

        ' Each block's _linkedcnets and _linkedgnets register the connectors and nets it feeds,
        ' following the path receiver, then input_divider or doubler, then input_mux, then pfd and
        ' lf.
        Me.input._linkedcnets.Add(Me.receiver.net_io(0))

        Me.receiver._linkedgnets = New List(Of net_generic) From {Me.netp, Me.netn, Me.net_recv0, Me.net_recv1, Me.net_recv2, Me.net_recv3}
        For Each io As net_connector In New net_connector() {Me.input_divider.net_io(0), Me.doubler.net_io(0), _
                                                         Me.pinp.net_io(0), Me.pinn.net_io(0)}
            Me.receiver._linkedcnets.Add(io)
        Next
        Me.input_divider._linkedgnets = New List(Of net_generic) From {Me.net_idiv0, Me.net_idiv1, Me.net_idiv2}
        For Each io As net_connector In New net_connector() {Me.input_mux.net_io(0)}
            Me.input_divider._linkedcnets.Add(io)
        Next
        Me.doubler._linkedgnets = New List(Of net_generic) From {Me.net_dblr0, Me.net_dblr1, Me.net_dblr2}
        For Each io As net_connector In New net_connector() {Me.input_mux.net_io(1)}
            Me.doubler._linkedcnets.Add(io)
        Next
        Me.input_mux._linkedgnets = New List(Of net_generic) From {Me.net_mux, Me.net_k0, Me.net_k1, Me.net_k2}
        For Each io As net_connector In New net_connector() {Me.pfd.net_io(0), Me.lf.net_io(0)}
            Me.input_mux._linkedcnets.Add(io)
        Next
        ' lf is given no power bitfields and one divide bitfield name.
        Me.lf._powerbf = {}
        Me.lf._dividebfs = {"sysclk_pll_mdiv"}
        For Each io As net_connector In New net_connector() {Me.osc.net_io(0)}
            Me.lf._linkedcnets.Add(io)
        Next
        For Each io As net_connector In New net_connector() {Me.control.net_io(0)}
            Me.pfd._linkedcnets.Add(io)
        Next
        Me.pfd._linkedcontrolnets = New List(Of net_control) From {Me.net_pfd, Me.net_lf}
        Me.pfd._linkeddisplays = New net_display() {Me.dis_pfdp, Me.dis_pfdn}
        ' These assignments replace osc's lists instead of adding to them, so anything already in
        ' them is dropped.
        Me.osc._linkedcnets = New List(Of net_connector) From {Me.k.net_io(0)}
        Me.osc._linkedgnets = New List(Of net_generic) From {Me.net_osc1, Me.net_osc2}
        Me.osc._linkeddisplays = New net_display() {Me.osc_freq}
        ' k shares the net_k0 to net_k2 objects with input_mux, so both blocks point at the same
        ' nets.
        Me.k._linkedgnets = New List(Of net_generic) From {Me.net_k0, Me.net_k1, Me.net_k2}
        For Each io As net_connector In New net_connector() {Me.pfd.net_io(1)}
            Me.k._linkedcnets.Add(io)
        Next
        Me.pinn._pinLabel = "43"
        Me.pinp._pinLabel = "42"

        ' Collects one connector from each block at the panel level, stored as Object.
        Me._linkedcnets = New List(Of Object) From _
        {Me.receiver.net_io(0), Me.pinn.net_io(0), Me.pinp.net_io(0), Me.input_divider.net_io(0), Me.lf.net_io(0), Me.pfd.net_io(0), _
         Me.osc.net_io(0), Me.control.net_io(0), Me.input_mux.net_io(0), Me.k.net_io(0)}

        Me.head.Title.Content = "System Clock"
        Me.setEmbeddedStyle()

        'set expand
        AddHandler Me.esc.MouseLeftButtonDown, AddressOf Me.Toggle_collapsed
        AddHandler Me.simple.MouseLeftButtonDown, AddressOf Me.Toggle_collapsed

        ' Both settings buttons map to the same key, so either one opens the same child window.
        MyBase.ChildWindowDictionary.Add(btn_simple_settings, "sysclk_systemclockglobal")
        MyBase.ChildWindowDictionary.Add(btn_expanded_settings, "sysclk_systemclockglobal")


    End Sub
#End Region

#Region "Manager Interconnection"
    Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)
        ' The implicit conversion throws if mgmt is not a SystemClockManager.
        Me.Manager = mgmt
        With Me.input
            .SetManager(Manager)
        End With

        With Me.k
            ' User edits go through UpdateUserDivide into Manager.KDivide, and the binding shows
            ' the manager's KDivide back in divEntry.
            .UpdateUserDivide = Sub(x) Me.Manager.KDivide = x
            .divEntry.SetBinding(TextBox.TextProperty, New Windows.Data.Binding("KDivide") With {.Source = Manager})
            ' Handlers are added on every call, so calling SetManager a second time attaches them
            ' again.
            AddHandler Manager.FeedbackDivideUpdated, AddressOf .DivideChanged
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged
        End With
        With Me.lf
            AddHandler Manager.FeedbackDivideUpdated, AddressOf .DivideChanged
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged
        End With
        With Me.input_divider
            .UpdateUserDivide = Sub(x) Me.Manager.JDivide = x
            .divEntry.SetBinding(TextBox.TextProperty, New Windows.Data.Binding("JDivide") With {.Source = Manager})

            AddHandler Manager.InputDivideUpdated, AddressOf .DivideChanged
            AddHandler Manager.InputDivideEnabledChanged, AddressOf .EnableChanged
        End With
        With Me.doubler
            AddHandler Manager.DoublerEnabledChanged, AddressOf .EnableChanged
        End With
        With Me.input_mux
            ' The mux selection is stored as DoublerEnable, so choosing an input means turning the
            ' doubler path on or off.
            .UpdateUserSelection = Sub(x) Me.Manager.DoublerEnable = x
            AddHandler Manager.DoublerChanged, AddressOf .SelectionChanged
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged
            AddHandler .Clicked, AddressOf Manager.ToggleInputMux

        End With
        With Me.ld
            AddHandler Manager.LockedUpdated, AddressOf .EnableChanged
        End With
        With Me.Stable
            AddHandler Manager.StableUpdated, AddressOf .EnableChanged
        End With
        With Me.osc
            .UpdateUserClick = Sub(x) Me.Manager.Calibrate = x
            AddHandler Manager.LockedUpdated, AddressOf .LockedChanged
            AddHandler Manager.CalibrateUpdated, AddressOf .CalibrationUpdated
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged
        End With
        With Me.pfd
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged
        End With
        With Me.control
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged
        End With
        With Me.doubler
            ' The doubler also receives DoublerEnabledChanged, so two events drive its
            ' EnableChanged.
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged
        End With
        With Me.receiver
            AddHandler Manager.InputErrorChanged, AddressOf .ErrorChanged
        End With
        With Me.pinn
            AddHandler Manager.InputErrorChanged, AddressOf .ErrorChanged
        End With
        With Me.pinp
            AddHandler Manager.InputErrorChanged, AddressOf .ErrorChanged
        End With
        Summary.SetManager(Manager)
        ' Runs after the dictionary entries added in the constructor, so both buttons are already
        ' in the map.
        MyBase.InitializeChildWindowBehavior()


    End Sub
    Overrides Sub SetFrequencyLimits(limits As FreqLim)

        MyBase.SetFrequencyLimits(limits)

        ' The input range fin applies to the receiver, the pins and their nets, and each gets
        ' Manager's tooltip.
        Dim f_min As Double = limits.min.sysclk.fin
        Dim f_max As Double = limits.max.sysclk.fin
        Dim blocks As List(Of baseBlock) = New List(Of baseBlock) From {Me.receiver, Me.pinn, Me.pinp}
        For Each b As baseBlock In blocks
            b._fminimum = f_min
            b._fmaximum = f_max
            b.ToolTip = Me.Manager.InputToolTip
            For Each n In b._linkedgnets
                n._fminimum = f_min
                n._fmaximum = f_max
            Next

        Next

        ' Only the input_divider block itself gets fin; its nets get the pfd range further down.
        blocks = New List(Of baseBlock) From {Me.input_divider}
        For Each b As baseBlock In blocks
            b._fminimum = f_min
            b._fmaximum = f_max

        Next
        ' The doubler block uses the xtal range, not fin.
        Me.doubler._fminimum = limits.min.sysclk.xtal
        Me.doubler._fmaximum = limits.max.sysclk.xtal

        ' Only the control nets of pfd and lf and the control block get the control range; the pfd
        ' and lf blocks get their own range below.
        f_min = limits.min.control
        f_max = limits.max.control
        blocks = New List(Of baseBlock) From {Me.pfd, Me.lf}
        For Each b As baseBlock In blocks
            For Each cn In b._linkedcontrolnets
                cn._fminimum = f_min
                cn._fmaximum = f_max
            Next
        Next


        Me.control._fminimum = f_min
        Me.control._fmaximum = f_max

        f_min = limits.min.sysclk.pfd
        f_max = limits.max.sysclk.pfd

        ' The list is reused: pfd, lf and input_mux blocks get the pfd range.
        blocks.Add(Me.input_mux)
        For Each b As baseBlock In blocks
            b._fminimum = f_min
            b._fmaximum = f_max

        Next
        ' After these two adds the list is {pfd, lf, input_mux, input_divider, k}, and all their
        ' nets get the pfd range, including k's shared net_k nets; input_divider's block range
        ' stays fin.
        blocks.Add(Me.input_divider)
        blocks.Add(Me.k)
        For Each b As baseBlock In blocks
            For Each n In b._linkedgnets
                n._fminimum = f_min
                n._fmaximum = f_max
            Next
        Next

        For Each d As net_display In {Me.dis_pfdn, Me.dis_pfdp}
            d._fminimum = f_min
            d._fmaximum = f_max
        Next

        ' The vco range goes first to osc's nets only.
        f_min = limits.min.sysclk.vco
        f_max = limits.max.sysclk.vco

        blocks = New List(Of baseBlock) From {Me.osc}
        For Each b As baseBlock In blocks
            For Each n In b._linkedgnets
                n._fminimum = f_min
                n._fmaximum = f_max
            Next
        Next


        ' The list is now {osc, k}, so both blocks get the vco range while k's nets keep the pfd
        ' range set above.
        blocks.Add(Me.k)
        For Each b As baseBlock In blocks
            b._fminimum = f_min
            b._fmaximum = f_max

        Next
        ' The oscillator frequency display uses the vco range, while dis_pfdp and dis_pfdn use the
        ' pfd range.
        Me.osc_freq._fminimum = f_min
        Me.osc_freq._fmaximum = f_max
    End Sub

    ''' <summary>
    ''' Copies the strokes of the outline, inline and expander shapes onto head, esc and backing.
    ''' The constructor calls it, so any override runs during construction.
    ''' </summary>
    Overridable Sub setEmbeddedStyle()
        Me.head.setOutlineColor(Me.outline.Stroke)
        Me.esc.setOutlineColor(Me.outline.Stroke)
        Me.backing.setOutlineColor(Me.outline.Stroke)

        Me.head.setInlineColor(Me.inline.Stroke)
        Me.esc.setInlineColor(Me.inline.Stroke)
        Me.backing.setInlineColor(Me.inline.Stroke)

        Me.head.setBorderColor(Me.expander.Stroke)
        Me.esc.setBorderColor(Me.expander.Stroke)
        Me.backing.setBorderColor(Me.expander.Stroke)

    End Sub

#End Region


End Class
