' Code-behind for an APLL diagram view. The constructor links each block to the nets, connectors
' and frequency displays it drives. SetManager binds the blocks to an ApllManager's properties and
' events. SetFrequencyLimits copies minimum and maximum frequencies from a FreqLim onto blocks,
' nets and displays. Channel should be set before SetFrequencyLimits runs, because it selects the
' VCO range.
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class level_apll

    Inherits baseLevel

    Private Manager As ApllManager

    ''' <summary>
    ''' Index into the limits' vco arrays in SetFrequencyLimits; it defaults to channel 0.
    ''' </summary>
    Public Property Channel As UShort = 0

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        RenderView()
        ' Signal path as wired here: pfd drives its control nets, the control connector and two
        ' displays, lf feeds osc, and osc feeds m and p.
        pfd._linkedcontrolnets = New List(Of net_control) From {net_pfd, net_lf}
        pfd._linkedcnets = New List(Of net_connector) From {control.net_io(0)}
        pfd._linkeddisplays = New net_display() {pfd_freq0, pfd_freq1}
        lf._linkedcnets = New List(Of net_connector) From {osc.net_io(0)}
        osc._linkedgnets = New List(Of net_generic) From {net_osc0, net_osc1, net_osc2}
        osc._linkedcnets = New List(Of net_connector) From {m.net_io(0), p.net_io(0)}
        osc._linkeddisplays = New net_display() {osc_freq}
        ' Add any initialization after the InitializeComponent() call.
        _linkedcnets = New List(Of Object) From {pfd.net_io(0), m.net_io(0), lf.net_io(0), osc.net_io(0), control.net_io(0), p.net_io(0)}
    End Sub
    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)
        ' Converts the BaseManager to ApllManager, so a manager of another type fails here at run
        ' time.
        Manager = mgmt
        ''Link MDivide
        With m
            ' Typed divide text goes straight to Manager.MDivide, and the binding below shows the
            ' manager's value in the same box.
            .UpdateUserDivide = Sub(x As String) Manager.MDivide = x
            .divEntry.SetBinding(TextBox.TextProperty, New Binding("MDivide") With {.Source = Manager})
            AddHandler Manager.FeedbackDivideUpdated, AddressOf m.DivideChanged
            AddHandler Manager.EnableChanged, AddressOf m.EnableChanged
        End With
        AddHandler Manager.FeedbackDivideUpdated, AddressOf lf.DivideChanged
        AddHandler Manager.EnableChanged, AddressOf lf.EnableChanged
        AddHandler Manager.LockedUpdated, AddressOf ld.EnableChanged
        ''Link PLL block
        AddHandler Manager.EnableChanged, AddressOf p.EnableChanged
        AddHandler Manager.EnableChanged, AddressOf pfd.EnableChanged
        AddHandler Manager.EnableChanged, AddressOf control.EnableChanged
        ''Link SetCalibrate
        osc.UpdateUserClick = Sub(x As String) Manager.Calibrate = CUShort(x)
        AddHandler Manager.LockedUpdated, AddressOf osc.LockedChanged
        AddHandler Manager.CalibrateUpdated, AddressOf osc.CalibrationUpdated
        AddHandler Manager.EnableChanged, AddressOf osc.EnableChanged
    End Sub
    Public Overrides Sub SetFrequencyLimits(ByVal limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)
        ' The channel's VCO range goes to osc's generic nets, the osc, p and m blocks, and
        ' osc_freq.
        Dim fmin As Double = limits.min.apll.vco(Channel)
        Dim fmax As Double = limits.max.apll.vco(Channel)
        Dim blocks As List(Of baseBlock) = New List(Of baseBlock) From {osc}
        For Each block As baseBlock In blocks
            For Each net As net_generic In block._linkedgnets
                net._fminimum = fmin
                net._fmaximum = fmax
            Next
        Next
        blocks.Add(p)
        blocks.Add(m)
        For Each block As baseBlock In blocks
            block._fminimum = fmin
            block._fmaximum = fmax
        Next
        osc_freq._fminimum = fmin
        osc_freq._fmaximum = fmax

        ' Runs after the VCO pass, so p's generic nets end up with the distribution input range
        ' while p itself keeps the VCO range.
        fmin = limits.min.dist.fin
        fmax = limits.max.dist.fin
        blocks = New List(Of baseBlock) From {p}
        For Each block As baseBlock In blocks
            For Each net As net_generic In block._linkedgnets
                net._fminimum = fmin
                net._fmaximum = fmax
            Next
        Next

        ' The PFD range goes to the pfd and lf blocks; m is then added so its generic nets and
        ' hops also get it, while block m keeps the VCO range.
        fmin = limits.min.apll.pfd
        fmax = limits.max.apll.pfd
        blocks = New List(Of baseBlock) From {pfd, lf}
        For Each block As baseBlock In blocks
            block._fminimum = fmin
            block._fmaximum = fmax
        Next
        blocks.Add(m)
        For Each block As baseBlock In blocks
            For Each net As net_generic In block._linkedgnets
                net._fminimum = fmin
                net._fmaximum = fmax
            Next
            For Each net As net_hop In block._linked_hops
                net._fminimum = fmin
                net._fmaximum = fmax
            Next
        Next
        For Each nd As net_display In {pfd_freq0, pfd_freq1}
            nd._fminimum = fmin
            nd._fmaximum = fmax
        Next
        ' Control range for the control nets and the control block.
        fmin = limits.min.control
        fmax = limits.max.control
        ' blocks still holds pfd, lf and m, so their control nets take the control range.
        For Each block As baseBlock In blocks
            For Each net As net_control In block._linkedcontrolnets
                net._fminimum = fmin
                net._fmaximum = fmax
            Next
        Next
        control._fminimum = fmin
        control._fmaximum = fmax
    End Sub
End Class
