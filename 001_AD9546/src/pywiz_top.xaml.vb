' Top level of a four-tab wizard (system clock, sources, channel 0, channel 1) that walks through
' each child's own inner tabs before moving to the next top tab, and publishes IsTabFirst and
' IsTabLast for the hosting form's buttons. SyncInputParameters loads the inputs with updates
' disabled, then forces a single output and error sync. ExportJson writes the "wizard" JSON object
' that the form reads back. The file also defines RefCommonManager, which keeps a reference's
' frequency, period and divide in step with the period and r bitfields of a refsContainer in both
' directions and can save and load its state as JSON.
Imports Clock.Components.ClockObjects.PartDescription
Imports Clock.Components.ClockObjects.TopLevel
Imports Clock.Components
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports DortaTor.Memory.BitFields

Public Class pywiz_top
    Inherits base_pywiz

    ''' <summary>
    ''' Maps source codes to display names; codes 10 and 15 have no entry, so any code outside the
    ''' listed keys is absent from the map.
    ''' </summary>
    Public _sourceNameDict As New Dictionary(Of UShort, String) From _
        {{0, "RefA"}, _
         {1, "RefAA"}, _
         {2, "RefB"}, _
         {3, "RefBB"}, _
         {6, "AuxRef0"}, _
         {7, "AuxRef1"}, _
         {11, "AuxRef2"}, _
         {12, "AuxRef3"}, _
         {8, "AuxNCO0"}, _
         {9, "AuxNCO1"}, _
         {13, "IUTS0"}, _
         {14, "IUTS1"}, _
         {4, "Feedback0"}, _
         {5, "Feedback1"}}

    ''' <summary>
    ''' Contiguous codes 0 to 7, but numbered differently from _sourceNameDict: for example AuxRef0
    ''' is 4 here and 6 there.
    ''' </summary>
    Public _extFbNameDict As New Dictionary(Of UShort, String) From _
        {{0, "RefA"}, _
         {1, "RefAA"}, _
         {2, "RefB"}, _
         {3, "RefBB"}, _
         {4, "AuxRef0"}, _
         {5, "AuxRef1"}, _
         {6, "AuxRef2"}, _
         {7, "AuxRef3"}}

    ''' <summary>
    ''' Codes 6 and 7 are skipped, so channel 1 outputs start at 8.
    ''' </summary>
    Public _intFbNameDict As New Dictionary(Of UShort, String) From _
        {{0, "Out0A"}, _
         {1, "Out0AN"}, _
         {2, "Out0B"}, _
         {3, "Out0BN"}, _
         {4, "Out0C"}, _
         {5, "Out0CN"}, _
         {8, "Out1A"}, _
         {9, "Out1AN"}, _
         {10, "Out1B"}, _
         {11, "Out1BN"}}

    ''' <summary>
    ''' Number of top-level tabs minus one, taken after InitializeComponent has created the tab
    ''' items.
    ''' </summary>
    Private maxTab As Integer = 0

    ''' <summary>
    ''' Children are registered by Name in the same order as the top tabs, indices 0 to 3.
    ''' Channel1's inner tab changes feed UpdateTabState because IsTabLast depends on Channel1's
    ''' inner position as well as the top tab.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        _children.Add(SystemClock.Name, SystemClock)
        _children.Add(Sources.Name, Sources)
        _children.Add(Channel0.Name, Channel0)
        _children.Add(Channel1.Name, Channel1)

        maxTab = Tabs.Items.Count - 1

        AddHandler Channel1.TabSelectionChanged, AddressOf UpdateTabState
    End Sub

    ''' <summary>
    ''' While False, ManageInputUpdate and ManageErrorDisplay do nothing; SyncInputParameters keeps
    ''' it False during the base input sync.
    ''' </summary>
    Private _allowUpdates As Boolean = False
    Public Property AllowUpdates As Boolean
        Set(value As Boolean)
            _allowUpdates = value
        End Set
        Get
            Return _allowUpdates
        End Get
    End Property

    Private _forceUpdates As Boolean = False
    ''' <summary>
    ''' Raised only for the forced sync pass in SyncInputParameters and cleared again afterwards.
    ''' </summary>
    Public Property ForceUpdates As Boolean
        Set(value As Boolean)
            _forceUpdates = value
        End Set
        Get
            Return _forceUpdates
        End Get
    End Property

    Public ReadOnly Property ChildHeight As Double
        Get
            Return 450
        End Get
    End Property

    Private _IsTabFirst As Boolean = True
    ''' <summary>
    ''' Notifies only on an actual change; the form binds this, inverted, to the Previous button's
    ''' IsEnabled.
    ''' </summary>
    Public Property IsTabFirst As Boolean
        Get
            Return Me._IsTabFirst
        End Get
        Set(value As Boolean)
            If value <> Me.IsTabFirst Then
                Me._IsTabFirst = value
                Me.NotifyPropertyChanged("IsTabFirst")
            End If
        End Set
    End Property

    Private _IsTabLast As Boolean = False
    Public Property IsTabLast As Boolean
        Get
            Return Me._IsTabLast
        End Get
        Set(value As Boolean)
            If value <> Me.IsTabLast Then
                Me._IsTabLast = value
                Me.NotifyPropertyChanged("IsTabLast")
            End If
        End Set
    End Property

    ''' <summary>
    ''' IsTabLast needs both conditions: for example, top tab 3 with Channel1 not on its last inner
    ''' tab still leaves Next enabled.
    ''' </summary>
    Protected Sub UpdateTabState()

        Dim tidx As Integer = Me.Tabs.SelectedIndex
        Me.IsTabFirst = (tidx = 0)
        Me.IsTabLast = (tidx = 3 And Me.Channel1.IsTabLast)

    End Sub

    ''' <summary>
    ''' Tab 0 has no inner tabs here, so Next moves straight to tab 1. On tabs 1 to 3, Next first
    ''' steps through the child's inner tabs and moves to the next top tab only when the child
    ''' reports its last inner tab.
    ''' </summary>
    Public Sub NextTab()

        Dim tidx As Integer = Me.Tabs.SelectedIndex

        If (tidx = 0) Then
            Me.Tabs.SelectedIndex = 1
        ElseIf (tidx = 1) Then
            If (Me.Sources.IsTabLast) Then
                Me.Tabs.SelectedIndex = 2
            Else
                Me.Sources.NextTab()
            End If
        ElseIf (tidx = 2) Then
            If (Me.Channel0.IsTabLast) Then
                Me.Tabs.SelectedIndex = 3
            Else
                Me.Channel0.NextTab()
            End If
        Else
            If (Me.Channel1.IsTabLast) Then
                Me.Tabs.SelectedIndex = 3
            Else
                Me.Channel1.NextTab()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Mirror of NextTab. On top tab 0 nothing happens, and a child that is not on its first inner
    ''' tab steps back internally before the top tab changes.
    ''' </summary>
    Public Sub PreviousTab()

        Dim tidx As Integer = Me.Tabs.SelectedIndex

        If (tidx = 1) Then
            If (Me.Sources.IsTabFirst) Then
                Me.Tabs.SelectedIndex = 0
            Else
                Me.Sources.PreviousTab()
            End If
        ElseIf (tidx = 2) Then
            If (Me.Channel0.IsTabFirst) Then
                Me.Tabs.SelectedIndex = 1
            Else
                Me.Channel0.PreviousTab()
            End If
        ElseIf (tidx = 3) Then
            If (Me.Channel1.IsTabFirst) Then
                Me.Tabs.SelectedIndex = 2
            Else
                Me.Channel1.PreviousTab()
            End If
        End If

    End Sub

    Private Sub Tabs_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Me.UpdateTabState()
    End Sub

    ''' <summary>
    ''' Updates are blocked while the base class copies the inputs, so input changes do not each
    ''' trigger an output or error sync. A single forced pass of both follows, and ForceUpdates is
    ''' cleared afterwards.
    ''' </summary>
    Public Overrides Sub SyncInputParameters()
        Me.AllowUpdates = False
        MyBase.SyncInputParameters()
        Me.AllowUpdates = True
        Me.ForceUpdates = True
        Me.ManageInputUpdate()
        Me.ManageErrorDisplay()
        Me.ForceUpdates = False

    End Sub

    Public Sub ManageErrorDisplay()
        If (Me.AllowUpdates) Then
            Me.SyncErrorObjects()
        End If

    End Sub

    Public Sub ManageInputUpdate()
        If (Me.AllowUpdates) Then
            Me.SyncOutputParameters()
        End If

    End Sub

    Public Sub LoadTopResults()
        Me.LoadOutputParameters()
    End Sub

    Public Sub Reset()
        ' The call text is built from the lower-cased PRODUCT_NAME, for example Reset('name') for
        ' a product called "Name".
        UpdateDisallowError("Reset('" + PRODUCT_NAME.ToLower() + "')", "")
    End Sub

    ''' <summary>
    ''' Writes "wizard": {"version": application version, "inputs": …}. The form's loader reads only
    ''' "inputs", so the version is not checked on load.
    ''' </summary>
    Public Sub ExportJson(ByRef writer As JsonWriter)
        writer.WritePropertyName("wizard")
        writer.WriteStartObject()

        writer.WritePropertyName("version")
        writer.WriteValue(My.Application.Info.Version.ToString())

        writer.WritePropertyName("inputs")
        Me.JsonStr(writer)


        writer.WriteEndObject()
    End Sub

    ''' <summary>
    ''' These read-only flags pass straight through to each source or output's Enable, so they
    ''' reflect the child controls' current state.
    ''' </summary>
    Public ReadOnly Property RefAEnable As Boolean
        Get
            Return Me.Sources.Refs.RefA.Enable
        End Get
    End Property

    Public ReadOnly Property RefAAEnable As Boolean
        Get
            Return Me.Sources.Refs.RefAA.Enable
        End Get
    End Property

    Public ReadOnly Property RefBEnable As Boolean
        Get
            Return Me.Sources.Refs.RefB.Enable
        End Get
    End Property

    Public ReadOnly Property RefBBEnable As Boolean
        Get
            Return Me.Sources.Refs.RefBB.Enable
        End Get
    End Property

    Public ReadOnly Property AuxRef0Enable As Boolean
        Get
            Return Me.Sources.AuxRefs.AuxRef0.Enable
        End Get
    End Property

    Public ReadOnly Property AuxRef1Enable As Boolean
        Get
            Return Me.Sources.AuxRefs.AuxRef1.Enable
        End Get
    End Property

    Public ReadOnly Property AuxRef2Enable As Boolean
        Get
            Return Me.Sources.AuxRefs.AuxRef2.Enable
        End Get
    End Property

    Public ReadOnly Property AuxRef3Enable As Boolean
        Get
            Return Me.Sources.AuxRefs.AuxRef3.Enable
        End Get
    End Property

    Public ReadOnly Property AuxNCO0Enable As Boolean
        Get
            Return Me.Sources.AuxNcos.AuxNCO0.Enable
        End Get
    End Property

    Public ReadOnly Property AuxNCO1Enable As Boolean
        Get
            Return Me.Sources.AuxNcos.AuxNCO1.Enable
        End Get
    End Property

    Public ReadOnly Property IUTS0Enable As Boolean
        Get
            Return Me.Sources.DigClkSources.Iuts0.Enable
        End Get
    End Property

    Public ReadOnly Property IUTS1Enable As Boolean
        Get
            Return Me.Sources.DigClkSources.Iuts1.Enable
        End Get
    End Property

    ''' <summary>
    ''' A feedback path counts as enabled when the channel's DPLL has any profile enabled, not from
    ''' a single Enable flag.
    ''' </summary>
    Public ReadOnly Property Feedback0Enable As Boolean
        Get
            Return Me.Channel0.Dpll.AnyProfileEnabled
        End Get
    End Property

    Public ReadOnly Property Feedback1Enable As Boolean
        Get
            Return Me.Channel1.Dpll.AnyProfileEnabled
        End Get
    End Property

    Public ReadOnly Property Out0AEnable As Boolean
        Get
            Return Me.Channel0.Dist.Out0A.Enable
        End Get
    End Property

    Public ReadOnly Property Out0BEnable As Boolean
        Get
            Return Me.Channel0.Dist.Out0B.Enable
        End Get
    End Property

    Public ReadOnly Property Out0CEnable As Boolean
        Get
            Return Me.Channel0.Dist.Out0C.Enable
        End Get
    End Property

    Public ReadOnly Property Out1AEnable As Boolean
        Get
            Return Me.Channel1.Dist.Out1A.Enable
        End Get
    End Property

    Public ReadOnly Property Out1BEnable As Boolean
        Get
            Return Me.Channel1.Dist.Out1B.Enable
        End Get
    End Property
End Class

''' <summary>
''' Links one reference's user frequency to the period bitfield and its divider to the r bitfield.
''' The setters write to the hardware, and the register-update handlers write the values back into
''' the properties.
''' </summary>
Public Class RefCommonManager
    Inherits BaseManager
    Protected apiRef As refsContainer

    Public Demod As DemodulatorManager

    ''' <summary>
    ''' Cleared in the constructor when HasExtTagging is False; Demod is then Nothing, so every
    ''' Demod use is guarded by this flag.
    ''' </summary>
    Private _HasDemod As Boolean = True
    Public Property HasDemod As Boolean
        Get
            Return _HasDemod
        End Get
        Set(value As Boolean)
            _HasDemod = value
        End Set
    End Property

    Private _period As ULong = 1
    ''' <summary>
    ''' Only a changed value is written to the period bitfield. When the value comes from
    ''' PeriodBitfield, the same number is written back.
    ''' </summary>
    Public Property Period As ULong
        Get
            Return _period
        End Get
        Set(value As ULong)
            If (value <> _period) Then
                _period = value
                SetPeriodBitfields()
            End If
        End Set
    End Property

    Public Event DivideUpdated(Divide As Double)
    Private _divide As UInt32 = 0
    ''' <summary>
    ''' A change recomputes the display text, raises DivideUpdated for bound divider blocks and
    ''' refreshes DivideDisplay; an unchanged value raises nothing.
    ''' </summary>
    Public Property Divide As UInt32
        Get
            Return _divide
        End Get
        Set(value As UInt32)
            If (value <> _divide) Then
                _divide = value
                _divDisplay = FormatDivideDisplay(Divide)
                RaiseEvent DivideUpdated(Divide)
                NotifyPropertyChanged("DivideDisplay")
            End If
        End Set
    End Property

    Private _divDisplay As String = "/1"
    ''' <summary>
    ''' The setter does not store the text. It parses the text and writes the r bitfield, and the
    ''' displayed text changes only when the register handler sets Divide. The notification makes
    ''' the text box fall back to the last accepted value if the entry was rejected.
    ''' </summary>
    Public Property DivideDisplay As String
        Get
            Return _divDisplay
        End Get
        Set(value As String)
            ExtractDivideValue(value)
            NotifyPropertyChanged("DivideDisplay")
        End Set
    End Property


    ''' <summary>
    ''' Last period read from the register; compared in PeriodBitfield to skip unchanged updates.
    ''' </summary>
    Private _periodBfValue As ULong = 0
    Public Property PeriodBitfieldValue As ULong
        Get
            Return _periodBfValue
        End Get
        Set(value As ULong)
            _periodBfValue = value
        End Set
    End Property
    ''' <summary>
    ''' Last divide read from the register, already including the +1 from DivideBitfield.
    ''' </summary>
    Private _divBfValue As UInt32 = 0
    Public Property DivideBitfieldValue As UInt32
        Get
            Return _divBfValue
        End Get
        Set(value As UInt32)
            _divBfValue = value
        End Set
    End Property


    ''' <summary>
    ''' The demodulator is created only when HasExtTagging is set, from the demod parts of both
    ''' containers, and added to Children so JSON save and load reach it. InitializeEvents runs
    ''' after the handlers have been added to EventConnections.
    ''' </summary>
    Public Sub New(ByRef refinRef As refsContainer, ByRef bandRef As refsContainer)
        MyBase.New()
        apiRef = refinRef

        If (HasExtTagging) Then
            Me.Demod = New DemodulatorManager(apiRef.demod, bandRef.demod)

            Me.Children.Add(Demod)
        Else
            HasDemod = False
        End If

        ConfigureEventDictionary()
        SetBitfieldLimits()
        SetFreqLimits()
        InitializeEvents()
    End Sub

    Protected Overrides Sub ConfigureEventDictionary()
        MyBase.ConfigureEventDictionary()
        ' Routes updates of the period and r registers to PeriodBitfield and DivideBitfield.
        EventConnections.Add(apiRef.period.period, New ViewModelEvent.Register_UpdatedEventHandler(AddressOf Me.PeriodBitfield))
        EventConnections.Add(apiRef.period.r, New ViewModelEvent.Register_UpdatedEventHandler(AddressOf Me.DivideBitfield))
    End Sub

    ''' <summary>
    ''' Connects a divider block both ways: the block's user input goes through ExtractDivideValue,
    ''' Divide changes call block.DivideChanged, and the block's text box shows DivideDisplay.
    ''' </summary>
    Public Overridable Sub AddDividerReference(ByRef block As baseDivider)
        block.UpdateUserDivide = New baseDivider.UserInput(AddressOf Me.ExtractDivideValue)
        AddHandler Me.DivideUpdated, AddressOf block.DivideChanged
        Dim divBinding As New System.Windows.Data.Binding("DivideDisplay")
        divBinding.Source = Me
        block.divEntry.SetBinding(System.Windows.Controls.TextBox.TextProperty, divBinding)
    End Sub

    ''' <summary>
    ''' Clamps to the bitfield's display range and then subtracts its display offset before writing.
    ''' For example, with a display range of 1 to 256 and an offset of 1, an input of 300 becomes
    ''' 256 and is written as 255.
    ''' </summary>
    Public Sub UpdateInputDivide(divide As Double)
        Dim settings As RangeUISettings = apiRef.period.r.BitField.UISettings
        Dim value As UInt32 = CType(divide, UInt32)
        ' Confine value to be within user min/max values
        value = Math.Max(CType(value, Double), settings.DisplayMinimum)
        value = Math.Min(CType(value, Double), settings.DisplayMaximum)

        value -= settings.DisplayOffset
        apiRef.period.r.SetBitFieldValue(Hex(value))
    End Sub

    ''' <summary>
    ''' Strips leading and trailing "/" characters and takes the absolute value, so "/4", "4" and
    ''' "-4" all give 4. Bad text or Nothing keeps the current Divide, which is then written again.
    ''' </summary>
    Protected Sub ExtractDivideValue(user_in As String)
        Dim div As Double = Divide
        Try
            div = Math.Abs(Convert.ToDecimal(user_in.Trim(New Char() {"/"c})))
        Catch eFormat As FormatException
        Catch eRef As NullReferenceException
        End Try
        Me.UpdateInputDivide(div)
    End Sub


    ''' <summary>
    ''' Writes {"Freq": FreqStr, &lt;child name&gt;: child object, …}, the shape JsonLoad expects.
    ''' </summary>
    Public Overrides Sub JsonSave(ByRef writer As JsonWriter)
        writer.WriteStartObject()

        writer.WritePropertyName("Freq")
        writer.WriteValue(FreqStr)

        For Each k As BaseManager In Children
            writer.WritePropertyName(k.Name)
            k.JsonSave(writer)
        Next
        writer.WriteEndObject()
    End Sub

    ''' <summary>
    ''' "Freq" sets UserFreq. Any other key goes to the first child with that Name, and keys that
    ''' match no child are ignored.
    ''' </summary>
    Public Overrides Sub JsonLoad(json As JObject)
        For Each k As KeyValuePair(Of String, JToken) In json
            If (k.Key = "Freq") Then
                UserFreq = Convert.ToDouble(k.Value)
                Continue For
            End If
            For Each child In Children
                If (k.Key = child.Name) Then
                    child.JsonLoad(k.Value)
                    Exit For
                End If
            Next
        Next
    End Sub


    Protected Sub SetBitfieldLimits()
    End Sub

    ' Frequency limits are usually derived from configuration logic
    Public Overridable Sub SetFreqLimits()
        ' Default range of 1 Hz to 500 MHz, with both limits in Hz_to_MHz units.
        FreqMin = 1 * Hz_to_MHz
        FreqMax = 500000000 * Hz_to_MHz
    End Sub


    ''' <summary>
    ''' With Freq in the same Hz_to_MHz scaling as the limits, the result is 1e18 divided by the
    ''' frequency in Hz; for example, 10 MHz gives a period of 1e11. A frequency outside FreqMin to
    ''' FreqMax leaves Period unchanged.
    ''' </summary>
    Protected Sub CalcPeriod()
        Dim top As ULong = 1.0E+18 * Hz_to_MHz
        If (Freq <= FreqMax And Freq >= FreqMin) Then
            Me.Period = top / Freq
        End If
    End Sub

    Protected Overridable Sub PeriodUpdated()
    End Sub

    Protected Overridable Sub SetPeriodBitfields()
        apiRef.period.period.SetBitFieldValue(Hex(Period))
    End Sub

    ''' <summary>
    ''' The demodulator is force-disabled whenever the reference is disabled, and released when it
    ''' is enabled.
    ''' </summary>
    Protected Overridable Sub SetEnable(state As Boolean)
        Enabled = state
        If (HasDemod) Then
            Demod.ForceDisable = Not state
        End If
    End Sub

    Public Sub ToggleEnable()
        SetEnable(Not Enabled)
    End Sub

    ''' <summary>
    ''' After the base update, the period and the demodulator's carrier frequency are updated from
    ''' the new Freq.
    ''' </summary>
    Protected Overrides Sub UpdateFreq()
        MyBase.UpdateFreq()
        CalcPeriod()
        If (HasDemod) Then
            Demod.CarrierFreq = Freq
        End If
    End Sub

    ''' <summary>
    ''' Also re-announces the current divide, so bound divider blocks and text boxes match even when
    ''' Divide itself has not changed.
    ''' </summary>
    Protected Overrides Sub TriggerOutgoingEvents()
        MyBase.TriggerOutgoingEvents()
        RaiseEvent DivideUpdated(Divide)
        NotifyPropertyChanged("DivideDisplay")
    End Sub

    ''' <summary>
    ''' Reacts only when the register value differs from the cached one, or when ForceUpdate is set.
    ''' </summary>
    Private Sub PeriodBitfield(reg As DortaTor.Memory.Register)
        Dim temp As ULong = CType(apiRef.period.period.BitField.Data, UInt64)
        If (PeriodBitfieldValue <> temp Or ForceUpdate) Then
            PeriodBitfieldValue = temp
            Me.Period = temp
            PeriodUpdated()
        End If
    End Sub

    Private Sub DivideBitfield(reg As DortaTor.Memory.Register)
        ' The bitfield stores divide minus one, so a register value of 3 gives Divide 4.
        Dim temp As UInt32 = CType(apiRef.period.r.BitField.Data, UInt32)
        temp += CType(1, UInt32)
        If (DivideBitfieldValue <> temp Or ForceUpdate) Then
            DivideBitfieldValue = temp
            Me.Divide = temp
        End If
    End Sub
End Class
