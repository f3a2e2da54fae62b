' Four WPF container levels for reference sources (IUTS, auxiliary reference, auxiliary NCO,
' primary reference) share one pattern. Each constructor wires nets between its input and source
' children and registers the children's first connectors in the level's own _linkedcnets.
' SetManager then gives the manager to the children and subscribes their error or enable handlers.
' SetFrequencyLimits copies minimum and maximum frequencies from a FreqLim onto blocks and their
' linked generic nets. Call SetManager before SetFrequencyLimits: the auxref, auxnco and ref
' versions read Manager there. In level_source_ref, IsSecondary should be set before both, because
' both branch on it.
Imports System.Windows.Controls
Public Class level_source_iuts
    Inherits levelSourceContainer

    Private Manager As BaseManager
    Private _iutsIndex As UInt16 = 0

    Public Sub New()
        Me.InitializeComponent()

        ' Adding netout_pfd to the input's generic nets means the loop over _linkedgnets in
        ' SetFrequencyLimits bounds the output net too. Replacing the input's connector list ties
        ' it to the source's first connector only.
        Me.input._linkedgnets.Add(Me.netout_pfd)
        Me.input._linkedcnets = New List(Of net_connector)({Me.source.net_io(0)})

        Dim b As baseBlock
        ' Exposes each child's first connector through this level's own list, so an enclosing
        ' level can link to them.
        For Each b In {Me.source, Me.input}
            Me._linkedcnets.Add(b.net_io(0))
        Next
    End Sub

    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)

        Me.Manager = mgmt
        Me.input.SetManager(Me.Manager)

        ' Each call to SetManager adds another EnabledUpdated handler to the manager's
        ' EnableChanged event.
        AddHandler Manager.EnableChanged, AddressOf Me.EnabledUpdated
    End Sub

    Public Overrides Sub SetFrequencyLimits(limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)

        ' Both children, and every generic net linked to them (netout_pfd through the input), get
        ' the same IUTS input range.
        Dim baseblocks As New List(Of baseBlock) From {Me.input, Me.source}
        Dim min_fin As Double = limits.min.inputs.iuts
        Dim max_fin As Double = limits.max.inputs.iuts

        Dim b As baseBlock
        For Each b In baseblocks
            b._fminimum = min_fin
            b._fmaximum = max_fin

            Dim gnet As net_generic
            For Each gnet In b._linkedgnets
                gnet._fminimum = min_fin
                gnet._fmaximum = max_fin
            Next
        Next
    End Sub

    ''' <summary>
    ''' The power state maps to a single bitfield, the valid field of the given IUTS container.
    ''' </summary>
    Public Sub ConfigureBitfieldRefs(ByRef iutsRef As Dclk_IutsContainer)
        ' map bitfields
        Me._powerbf = {iutsRef.valid.UniqueName}
    End Sub

    Public Property IutsIndex As UInt16
        Get
            Return Me._iutsIndex
        End Get
        Set(ByVal value As UInt16)
            Me._iutsIndex = value
            ' Keeps the source block's Index in step with the value stored here.
            Me.source.Index = Me._iutsIndex
        End Set
    End Property

    Public Property NetOutWidth As Double
        Get
            Return Me.netout_pfd.Width
        End Get
        Set(value As Double)
            Me.netout_pfd.Width = value
        End Set
    End Property
End Class


Public Class level_source_auxref
    Inherits levelSourceContainer

    Private _auxRefIndex As UInt16 = 0

    Private Manager As AuxRefManager

    Public Sub New()
        Me.InitializeComponent()

        ' The carrier now feeds the receiver's connector and the source links back to the input.
        ' Because netout_pfd hangs off channel_divider, it later receives the DPD limits rather
        ' than the auxref input limits.
        Me.input.carrier._linkedcnets = New List(Of net_connector)({Me.source.receiver.net_io(0)})
        Me.source._linkedcnets.Add(Me.input.net_io(0))
        Me.source.channel_divider._linkedgnets.Add(Me.netout_pfd)
        ' set child blocks
        Me._childLevels = New List(Of baseLevel)({Me.source})

        Dim b As baseBlock
        For Each b In Me._childBlocks
            Me._linkedcnets.Add(b.net_io(0))
        Next

        ' Registers the first connector of each child level (here only source) with this level.
        Dim l As baseLevel
        For Each l In Me._childLevels
            Me._linkedcnets.Add(l.net_io(0))
        Next
    End Sub

    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)

        Me.Manager = mgmt
        ' set input
        Me.input.carrier.SetManager(Me.Manager)
        ' With a demodulator, the embedded block is managed by it and follows its error state.
        ' Otherwise the block is simply drawn unpowered.
        If Me.Manager.HasDemod Then
            Me.input.embedded.SetManager(Me.Manager.Demod)
            AddHandler Me.Manager.Demod.ErrorStateChanged, AddressOf Me.input.embedded.ErrorChanged
        Else
            Me.input.embedded.IsPowered = False
        End If

        ' set channel
        Me.source.SetManager(Me.Manager)
    End Sub

    ''' <summary>
    ''' Reads Manager.HasDemod and Manager.Demod, so SetManager must already have run.
    ''' </summary>
    Public Overrides Sub SetFrequencyLimits(limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)

        ' set fmin/fmax of frequency-handling items
        Dim min_fin As Double = limits.min.inputs.auxref
        Dim max_fin As Double = limits.max.inputs.auxref

        ' In the first pass only the generic nets of carrier, receiver and pin get the auxref
        ' range. The blocks themselves get it in the second pass, together with channel_divider.
        Dim baseblocks As New List(Of baseBlock) From {Me.input.carrier, Me.source.receiver, Me.source.pin}

        Dim b As baseBlock
        For Each b In baseblocks
            Dim gnet As net_generic
            For Each gnet In b._linkedgnets
                gnet._fminimum = min_fin
                gnet._fmaximum = max_fin
            Next
        Next

        baseblocks.Add(Me.source.channel_divider)
        For Each b In baseblocks
            b._fminimum = min_fin
            b._fmaximum = max_fin
        Next

        ' set dpd validity
        min_fin = limits.min.dpll.dpd
        max_fin = limits.max.dpll.dpd

        ' After min_fin and max_fin are reassigned, channel_divider's nets, netout_pfd among them,
        ' are bounded by the DPD range even though the divider block keeps the auxref range.
        baseblocks = New List(Of baseBlock) From {Me.source.channel_divider}
        For Each b In baseblocks
            Dim gnet As net_generic
            For Each gnet In b._linkedgnets
                gnet._fminimum = min_fin
                gnet._fmaximum = max_fin
            Next
        Next

        ' set this for the embedded demodulator if Auxiliary
        If Me.Manager.HasDemod Then
            ' The embedded demodulator input gets the DPD range, not the auxref range, because
            ' min_fin and max_fin were already reassigned above.
            Dim baseblocks2 As New List(Of baseBlock) From {Me.input.embedded}
            For Each b In baseblocks2
                b._fminimum = min_fin
                b._fmaximum = max_fin
                b.ToolTip = Me.Manager.Demod.InputToolTip
            Next
        End If
    End Sub

    Public Property AuxRefIndex As UInt16
        Get
            Return Me._auxRefIndex
        End Get
        Set(ByVal value As UInt16)
            Me._auxRefIndex = value
            Me.source.AuxRefIndex = Me._auxRefIndex
        End Set
    End Property

    Public Property NetOutWidth As Double
        Get
            Return netout_pfd.Width
        End Get
        Set(value As Double)
            netout_pfd.Width = value
        End Set
    End Property
End Class


Public Class level_source_auxnco
    Inherits levelSourceContainer

    Private Manager As AuxNcoManager
    Private _auxncoRef As aux_ncoContainer
    Private _ncoIndex As UInt16 = 0


    Public Sub New()
        Me.InitializeComponent()

        ' The carrier's only connector is the source's first one, and netout_pfd is linked to the
        ' carrier. The source is a child block and the input is a child level, so both first
        ' connectors are exposed below.
        Me.input.carrier._linkedcnets = New List(Of net_connector)({Me.source.net_io(0)})
        Me.input.carrier._linkedgnets.Add(Me.netout_pfd)
        Me._childBlocks = New List(Of baseBlock)({Me.source})
        Me._childLevels = New List(Of baseLevel)({Me.input})

        ' set connectors
        Dim b As baseBlock
        For Each b In Me._childBlocks
            Me._linkedcnets.Add(b.net_io(0))
        Next

        Dim l As baseLevel
        For Each l In Me._childLevels
            Me._linkedcnets.Add(l.net_io(0))
        Next
    End Sub

    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)

        Me.Manager = mgmt
        ' setup carrier block
        Me.input.carrier.SetManager(Me.Manager)
        ' Embedded tagging depends on the global flag here, while SetFrequencyLimits checks
        ' Manager.HasTag before adding the embedded block.
        If Globals.HasExtTagging Then
            Me.input.embedded.SetManager(Me.Manager.Tag)
        Else
            Me.input.embedded.IsPowered = False
        End If

        AddHandler Me.Manager.EnableChanged, AddressOf Me.EnabledUpdated
    End Sub

    Public Overrides Sub SetFrequencyLimits(limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)

        ' The embedded block joins the list only when the manager reports a tag, so otherwise its
        ' range is left untouched.
        Dim baseblocks As New List(Of baseBlock) From {Me.input.carrier, Me.source}
        If Me.Manager.HasTag Then
            baseblocks.Add(Me.input.embedded)
        End If

        ' The auxiliary NCO reuses the IUTS input range for the carrier, the source, the optional
        ' embedded block and all of their generic nets.
        Dim min_fin As Double = limits.min.inputs.iuts
        Dim max_fin As Double = limits.max.inputs.iuts

        Dim b As baseBlock
        For Each b In baseblocks
            b._fminimum = min_fin
            b._fmaximum = max_fin

            Dim gnet As net_generic
            For Each gnet In b._linkedgnets
                gnet._fminimum = min_fin
                gnet._fmaximum = max_fin
            Next
        Next
    End Sub

    ''' <summary>
    ''' The reference is kept because the power conversions below read and write these fields.
    ''' ConfigureBitfieldRefs must run before either conversion is used.
    ''' </summary>
    Public Sub ConfigureBitfieldRefs(ByRef auxncoRef As aux_ncoContainer)
        Me._auxncoRef = auxncoRef
        ' map bitfields
        Me._powerbf = {Me._auxncoRef.freq_center.UniqueName, Me._auxncoRef.freq_offset.UniqueName}
    End Sub
    ''' <summary>
    ''' The level counts as powered when either field is nonzero. For example, center 0 with offset
    ''' 5 gives Not (True And False), which is True.
    ''' </summary>
    Protected Overrides Function bitfield_to_power() As Object
        Return (Not (Me._auxncoRef.freq_center.BitField.Data = 0 And Me._auxncoRef.freq_offset.BitField.Data = 0))
    End Function
    Protected Overrides Sub power_to_bitfield(ByVal [bool] As Boolean)
        Me._auxncoRef.freq_center.SetBitFieldValue(Hex(0))
        Me._auxncoRef.freq_offset.SetBitFieldValue(Hex(0))
    End Sub

    Public Property AuxNcoIndex As UInt16
        Get
            Return Me._ncoIndex
        End Get
        Set(ByVal value As UInt16)
            Me._ncoIndex = value
        End Set
    End Property

    Public Property NetOutWidth As Double
        Get
            Return netout_pfd.Width
        End Get
        Set(value As Double)
            netout_pfd.Width = value
        End Set
    End Property
End Class


Public Class level_source_ref
    Inherits levelSourceContainer

    Private Manager As RefPrimaryManager
    ''' <summary>
    ''' Chooses single-ended instead of differential input limits and disables the primary-only
    ''' error wiring and tooltips.
    ''' </summary>
    Private _secondary As Boolean = False

    Public Sub New()
        Me.InitializeComponent()

        Me.input.carrier._linkedcnets = New List(Of net_connector)({Me.source.receiver.net_io(0)})
        Me.source._linkedcnets.Add(Me.input.net_io(0))
        Me.source.channel_divider._linkedgnets.Add(netout_pfd)
        ' set child blocks
        Me._childLevels = New List(Of baseLevel)({Me.source})

        Dim b As baseBlock
        For Each b In Me._childBlocks
            Me._linkedcnets.Add(b.net_io(0))
        Next

        Dim l As baseLevel
        For Each l In Me._childLevels
            Me._linkedcnets.Add(l.net_io(0))
        Next
    End Sub

    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)

        Me.Manager = mgmt
        ' setup carrier block
        Me.input.carrier.SetManager(Me.Manager)
        ' Only a primary reference subscribes its carrier, receiver and both pins to the manager's
        ' InputErrorChanged event.
        If Not Me.IsSecondary Then
            For Each bb As baseBlock In {Me.input.carrier, Me.source.receiver, Me.source.pinn, Me.source.pinp}
                AddHandler Me.Manager.InputErrorChanged, AddressOf bb.ErrorChanged
            Next
        End If
        If Globals.HasExtTagging Then
            Me.input.embedded.SetManager(Me.Manager.Demod)
            AddHandler Me.Manager.Demod.ErrorStateChanged, AddressOf Me.input.embedded.ErrorChanged
        Else
            Me.input.embedded.IsPowered = False
        End If

        ' setup channel
        Me.source.SetManager(Me.Manager)
    End Sub

    Public Overrides Sub SetFrequencyLimits(limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)

        ' set fmin/fmax of frequency-handling items
        Dim min_fin As Double
        Dim max_fin As Double
        ' Example: with IsSecondary True, every block below is bounded by ref_se. With IsSecondary
        ' False, they use ref_diff.
        If Me.IsSecondary Then
            min_fin = limits.min.inputs.ref_se
            max_fin = limits.max.inputs.ref_se
        Else
            min_fin = limits.min.inputs.ref_diff
            max_fin = limits.max.inputs.ref_diff
        End If

        Dim baseblocks As New List(Of baseBlock) From {Me.input.carrier, Me.source.receiver, Me.source.pinn, Me.source.pinp}

        Dim b As baseBlock
        For Each b In baseblocks
            b._fminimum = min_fin
            b._fmaximum = max_fin
            ' The manager's tooltip is appended with += to whatever the block already shows, so
            ' each call adds the text again.
            If Not Me.IsSecondary Then
                b.ToolTip += Me.Manager.InputToolTip
            End If
            Dim gnet As net_generic
            For Each gnet In b._linkedgnets
                gnet._fminimum = min_fin
                gnet._fmaximum = max_fin
            Next
        Next

        ' channel_divider keeps the reference input range for itself, while the following loop
        ' gives its generic nets, including netout_pfd, the DPD range.
        baseblocks = New List(Of baseBlock) From {Me.source.channel_divider}
        For Each b In baseblocks
            b._fminimum = min_fin
            b._fmaximum = max_fin
        Next

        ' set dpd validity
        min_fin = limits.min.dpll.dpd
        max_fin = limits.max.dpll.dpd

        Dim gnet2 As net_generic
        For Each b In baseblocks
            For Each gnet2 In b._linkedgnets
                gnet2._fminimum = min_fin
                gnet2._fmaximum = max_fin
            Next
        Next

        ' When a demodulator exists, the embedded block receives the DPD range and the
        ' demodulator's tooltip, which replaces its previous text.
        If Me.Manager.HasDemod Then
            baseblocks = New List(Of baseBlock) From {Me.input.embedded}
            For Each b In baseblocks
                b._fminimum = min_fin
                b._fmaximum = max_fin
                b.ToolTip = Me.Manager.Demod.InputToolTip
            Next
        End If
    End Sub

    ''' <summary>
    ''' The setter forwards the flag to the source. Set it before SetManager and SetFrequencyLimits,
    ''' since both read it.
    ''' </summary>
    Public Property IsSecondary As Boolean
        Get
            Return Me._secondary
        End Get
        Set(ByVal value As Boolean)
            Me._secondary = value
            Me.source.IsSecondary = Me.IsSecondary
        End Set
    End Property

    ''' <summary>
    ''' RefName and the two pin labels below hold no local copy and read and write the source's
    ''' values directly.
    ''' </summary>
    Public Property RefName() As String
        Get
            Return Me.source.RefName
        End Get
        Set(ByVal value As String)
            Me.source.RefName = value
        End Set
    End Property

    Public Property NetOutWidth As Double
        Get
            Return netout_pfd.Width
        End Get
        Set(value As Double)
            netout_pfd.Width = value
        End Set
    End Property

    Public Property Positive_PinLabel As String
        Get
            Return Me.source.Positive_PinLabel
        End Get
        Set(ByVal value As String)
            Me.source.Positive_PinLabel = value
        End Set
    End Property


    Public Property Negative_PinLabel As String
        Get
            Return Me.source.Negative_PinLabel
        End Get
        Set(ByVal value As String)
            Me.source.Negative_PinLabel = value
        End Set
    End Property
End Class
