' A WPF level for one distribution output. The constructor links the divider (qa), the modulator
' and the output buffer to the carrier and embedded outputs, and collects their connectors.
' SetManager binds these blocks to a DistributionChannelManager. SetFrequencyLimits and
' updateBfRefs push frequency ranges and register bit-field names into them. HasTags chooses
' between the tagged path (qa with its q divider and modulator counter, plus the modulator block)
' and the single untagged divider; HasExternalTags decides whether modulator toggling and error
' reporting are wired. Index picks which divider and modulator fields updateBfRefs uses.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>
''' Interaction logic for level_out_ad9546.xaml
''' </summary>
Partial Public Class level_out_ad9546
    Inherits baseLevel


    Private Manager As DistributionChannelManager
    Private _index As UShort = 0
    Private _HasTags As Boolean = True
    Private _HasExternalTags As Boolean = True


    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        buffer0._pinLabel = New String() {"5", "4"}
        RenderView()
        ' The tag flags are read here, so they are fixed before SetManager and SetFrequencyLimits
        ' consult them.
        HasTags = Globals.HasFeedbackTags()
        HasExternalTags = Globals.HasExtTagging

        'Nets
        qa._linkedgnets = New List(Of net_generic) From {net_qa}
        ' qa's output feeds the buffer, the modulator and the carrier output; the modulator feeds
        ' the embedded output.
        qa._linkedcnets = New List(Of net_connector) From {buffer0.net_io(0), modulator.net_io(0), output.carrier.net_io(0)}
        modulator._linkedcnets = New List(Of net_connector) From {output.embedded.net_io(0)}
        ' qa._qDiv and qa._modCount are sub-dividers inside qa, listed so their connectors join
        ' this level's net list.
        Me._childBlocks = New List(Of baseBlock) From {buffer0, qa, qa._qDiv, qa._modCount, modulator}
        Me._childLevels = New List(Of baseLevel) From {output}
        For Each b As baseBlock In _childBlocks
            Me._linkedcnets.Add(b.net_io(0))
        Next
        For Each l As baseLevel In _childLevels
            Me._linkedcnets.Add(l.net_io(0))
        Next

    End Sub


    ''' <summary>
    ''' handle manager specific setup here
    ''' </summary>
    ''' <param name="mgmt"></param>
    ''' <remarks></remarks>
    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)

        MyBase.SetManager(mgmt)
        Manager = mgmt
        If HasTags Then
            'Bind Divider

            With qa._qDiv
                ' Typed input goes to Manager.Divide, and the binding shows the manager's value
                ' back.
                .UpdateUserDivide = New baseDivider.UserInput(Sub(x As String) Manager.Divide = x)
                Dim b As New Binding("Divide") With {.Source = Manager}
                .divEntry.SetBinding(TextBox.TextProperty, b)
                AddHandler Manager.EnableChanged, AddressOf .EnableChanged
            End With

            With qa._modCount
                ' Both this counter and the modulator block below read and write ModulatorCount,
                ' so they always show the same count.
                .UpdateUserDivide = New baseDivider.UserInput(Sub(x As String) Manager.ModulatorCount = x)
                Dim b As New Binding("ModulatorCount") With {.Source = Manager}
                .divEntry.SetBinding(TextBox.TextProperty, b)
                AddHandler Manager.EnableChanged, AddressOf .EnableChanged
            End With

            With qa
                .UpdateUserDivide = New baseDivider.UserInput(Sub(x As String) Manager.TotalDivideDisplay = x)
                ' One-way, so the binding never writes text back; user edits reach the manager
                ' only through UpdateUserDivide.
                Dim b As New Binding("TotalDivideDisplay") With {.Source = Manager, .Mode = BindingMode.OneWay}
                .divEntry.SetBinding(TextBox.TextProperty, b)

                AddHandler Manager.TotalDivideUpdated, AddressOf .DivideChanged
                AddHandler Manager.EnableChanged, AddressOf .EnableChanged
            End With

            qaUntagged.Visibility = Windows.Visibility.Collapsed

            With modulator
                .UpdateUserDivide = New baseDivider.UserInput(Sub(x As String) Manager.ModulatorCount = x)
                Dim b As New Binding("ModulatorCount") With {.Source = Manager}
                .divEntry.SetBinding(TextBox.TextProperty, b)

                AddHandler Manager.ModulatorCountUpdated, AddressOf .DivideChanged
                ' The modulator's enable follows ModulatorEnableUpdated, not the general
                ' EnableChanged.
                AddHandler Manager.ModulatorEnableUpdated, AddressOf .EnableChanged
            End With
        Else
            'Bind Untagged Divider
            With qaUntagged
                ' Writes Manager.Divide but displays DivideUntagged.
                .UpdateUserDivide = New baseDivider.UserInput(Sub(x As String) Manager.Divide = x)
                Dim b As New Binding("DivideUntagged") With {.Source = Manager}
                .divEntry.SetBinding(TextBox.TextProperty, b)

                AddHandler Manager.EnableChanged, AddressOf .EnableChanged
            End With
            qa.Visibility = Windows.Visibility.Collapsed
        End If

        buffer0.ToggleEnable = New block_buffer_out_ad9546.UserToggleState(AddressOf Manager.ToggleDriverEnable)
        If HasExternalTags Then
            buffer0.ToggleModulatorEnable = New block_buffer_out_ad9546.UserToggleState(AddressOf Manager.ToggleModulatorEnable)
            AddHandler Manager.ModulatorErrorChanged, AddressOf output.embedded.ErrorChanged
        Else
            ' A no-op delegate, so toggling the modulator on buffer0 does nothing when external
            ' tagging is absent.
            buffer0.ToggleModulatorEnable = New block_buffer_out_ad9546.UserToggleState(Sub()
                                                                                        End Sub)
        End If

        AddHandler Manager.DriverEnableUpdated, AddressOf buffer0.EnableChanged
        ' A driver enable change updates both the buffer and the carrier output.
        AddHandler Manager.DriverEnableUpdated, AddressOf output.carrier.EnableChanged

        If HasTags Then
            AddHandler Manager.ModulatorEnableUpdated, AddressOf output.embedded.EnableChanged
        Else
            ' Without tags the embedded output is shown unpowered and gets no enable events.
            output.embedded.IsPowered = False
        End If

    End Sub

    ''' <summary>
    ''' set min, max freqs
    ''' </summary>
    ''' <param name="limits"></param>
    ''' <remarks></remarks>
    Public Overrides Sub SetFrequencyLimits(ByVal limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)

        ' The dividers and modulator take the distribution input range; below, the nets and hops
        ' of these blocks and buffer0 take the output range.
        Dim fminimum As Double = limits.min.dist.fin
        Dim fmaximum As Double = limits.max.dist.fin

        Dim blocks As New List(Of baseBlock) From {qa, qaUntagged, modulator}
        For Each b As baseBlock In blocks
            b._fminimum = fminimum
            b._fmaximum = fmaximum
        Next

        fminimum = limits.min.dist.fout
        fmaximum = limits.max.dist.fout

        ' buffer0 is added so its nets and hops also get the output limits.
        blocks.Add(buffer0)
        For Each b As baseBlock In blocks
            For Each g As net_generic In b._linkedgnets
                g._fminimum = fminimum
                g._fmaximum = fmaximum
            Next
            For Each h As net_hop In b._linked_hops
                h._fminimum = fminimum
                h._fmaximum = fmaximum
            Next
        Next

        blocks = New List(Of baseBlock) From {buffer0, output.carrier}
        For Each b As baseBlock In blocks
            b._fminimum = fminimum
            b._fmaximum = fmaximum
        Next

        If HasExternalTags Then
            blocks = New List(Of baseBlock) From {output.embedded}
            For Each b As baseBlock In blocks
                b._fminimum = fminimum
                b._fmaximum = fmaximum
                ' Reads Manager, so with external tags SetManager must already have run.
                b.ToolTip = Manager.ModulatorToolTip
            Next
        End If


    End Sub

    ''' <summary>
    ''' Pass brand new channel container refs
    ''' </summary>
    ''' <param name="ch"></param>
    ''' <remarks></remarks>
    Public Sub updateBfRefs(ByVal ch As channelContainer)
        Dim modEnable As BitFieldContainer
        Dim modCounter As BitFieldContainer
        ' Index 1 selects the b fields, 2 the c fields, and any other value, including 0, the a
        ' fields.
        If Index = 1 Then
            modEnable = ch.distribution.mod_en_b
            modCounter = ch.distribution.mod_counter_b
        ElseIf Index = 2 Then
            modEnable = ch.distribution.mod_en_c
            modCounter = ch.distribution.mod_counter_c
        Else
            modEnable = ch.distribution.mod_en_a
            modCounter = ch.distribution.mod_counter_a
        End If

        ' Only even-numbered dividers are used: Index 1 uses divider 2, Index 2 uses divider 4.
        output.carrier._powerbf = {ch.distribution.divider(Index * 2).dist_ctrl_drv_a_pd.UniqueName}
        output.embedded._powerbf = {modEnable.UniqueName}
        ' The enable-field entries use _pdlogic False, while the pd_reg entries for qa and this
        ' level use True.
        output.embedded._pdlogic = False

        ' The buffer depends on both the driver power-down field and the modulator enable field.
        buffer0._powerbf = {ch.distribution.divider(Index * 2).dist_ctrl_drv_a_pd.UniqueName, modEnable.UniqueName}
        qa._powerbf = {ch.pd_reg.UniqueName}
        qa._pdlogic = True
        ' qa and its q divider share the same divide and half_divide fields.
        qa._dividebfs = {ch.distribution.divider(Index * 2).divide.UniqueName,
                         ch.distribution.divider(Index * 2).half_divide.UniqueName}

        qa._qDiv._powerbf = {ch.pd_reg.UniqueName}
        qa._qDiv._dividebfs = {ch.distribution.divider(Index * 2).divide.UniqueName,
                               ch.distribution.divider(Index * 2).half_divide.UniqueName}

        modulator._powerbf = {modEnable.UniqueName}
        modulator._dividebfs = {modCounter.UniqueName}
        qa._modCount._powerbf = {modEnable.UniqueName}
        qa._modCount._dividebfs = {modCounter.UniqueName}
        ' The counter's display range and offset come from the counter field's UI settings.
        Dim rangeSettings As DortaTor.Memory.BitFields.RangeUISettings = modCounter.BitField.UISettings
        qa._modCount._powerbf = {modEnable.UniqueName}
        qa._modCount._dividebfs = {modCounter.UniqueName}
        qa._modCount._divmin = rangeSettings.DisplayMinimum
        qa._modCount._divmax = rangeSettings.DisplayMaximum
        ' A nonzero DisplayOffset becomes True.
        qa._modCount._divideoffset = Convert.ToBoolean(rangeSettings.DisplayOffset)
        ' From here on rangeSettings describes the divide field, not the counter.
        rangeSettings = ch.distribution.divider(Index * 2).divide.BitField.UISettings
        qa._divmin = 1
        ' The minimum is fixed at 1 rather than read from the field; if DisplayMaximum is 100, the
        ' limit becomes 100.5.
        qa._divmax = rangeSettings.DisplayMaximum + 0.5
        qa._divideoffset = Convert.ToBoolean(rangeSettings.DisplayOffset)

        qa._qDiv._divmin = 1
        qa._qDiv._divmax = rangeSettings.DisplayMaximum + 0.5
        qa._qDiv._divideoffset = Convert.ToBoolean(rangeSettings.DisplayOffset)

        ' The level itself is powered from the channel's pd_reg.
        Me._powerbf = {ch.pd_reg.UniqueName}
        Me._pdlogic = True


    End Sub

    Public Property HasTags() As Boolean
        Get
            Return Me._HasTags
        End Get
        Set(ByVal value As Boolean)
            Me._HasTags = value
        End Set
    End Property

    Public Property HasExternalTags() As Boolean
        Get
            Return Me._HasExternalTags
        End Get
        Set(ByVal value As Boolean)
            Me._HasExternalTags = value
        End Set
    End Property

    ''' <summary>
    ''' Read by updateBfRefs, so set it before calling that method.
    ''' </summary>
    Public Property Index() As UShort
        Get
            Return _index
        End Get
        Set(ByVal value As UShort)
            _index = value
            ' Raises the change notification so bindings on Index refresh.
            Me.NotifyPropertyChanged("Index")
        End Set
    End Property
End Class
