' Mirrors a reference-input receiver's register bitfields (power-down, receiver mode, differential
' mode, single-ended mode) into view-model properties. From those it derives whether the input is
' enabled and whether its frequency is outside the range allowed for the active receiver mode.
' Register update events registered in ConfigureEventDictionary reach PowerDownBitfield and
' DifferentialBitfield, which cache the raw values and then call CalcEnable and CalcInputError.
' The frequency ranges come from MainWindow.FreqLimits and also build the input tooltip.
' RefSecondaryManager reuses the flow but keeps Differential at False and writes single-ended mode
' whenever it is enabled.
Imports DortaTor
Imports Clock.Components
Public Class RefPrimaryManager
    Inherits RefCommonManager


#Region "PowerDown"
    ''' <summary>
    ''' Starts True, so CalcEnable reports the input disabled until PowerDownBitfield has read the
    ''' register.
    ''' </summary>
    Public Property PowerDown() As Boolean = True
#End Region

    ''' <summary>
    ''' SE is 0 and Diff is 1; DifferentialBitfield compares the mode bitfield against Diff.
    ''' </summary>
    Public Enum ReceiverMode As UShort
        SE
        Diff
    End Enum
    ''' <summary>
    ''' Only DC_LVDS changes behaviour, by selecting FinDcLvds in CalcInputError; AC and DC both use
    ''' FinDiff.
    ''' </summary>
    Public Enum DiffMode As UShort
        AC
        DC
        DC_LVDS
    End Enum
#Region "DifferentialEnable"
    Public Event DifferentialEnableChanged(ByVal state As Boolean)
    ''' <summary>
    ''' Tracks if enable button is set (req differential)
    ''' </summary>
    ''' <remarks></remarks>
    Private _diffEnValue As Boolean = False
    ''' <summary>
    ''' Follows Differential, but CalcEnable forces it to False while powered down.
    ''' </summary>
    Public Property DifferentialEnable() As Boolean
        Get
            Return _diffEnValue
        End Get
        Set(ByVal value As Boolean)
            If value <> DifferentialEnable Then
                _diffEnValue = value
                RaiseEvent DifferentialEnableChanged(value)
            End If

        End Set
    End Property
#End Region

#Region "Diff"

    Private _diffValue As Boolean = False
    ''' <summary>
    ''' Overridable so RefSecondaryManager can keep it at False.
    ''' </summary>
    Public Overridable Property Differential() As Boolean
        Get
            Return _diffValue
        End Get
        Set(ByVal value As Boolean)
            If value <> Differential Then
                _diffValue = value
                NotifyPropertyChanged("Differential")
            End If
        End Set
    End Property
#End Region

#Region "SingleEndedMode"
    Private _seModeValue As UShort = 0
    ''' <summary>
    ''' Holds the raw single_ended_mode_div1 value; CalcEnable treats 3 as disabled unless the input
    ''' is differential.
    ''' </summary>
    Public Property SingleEndedMode() As UShort
        Get
            Return _seModeValue
        End Get
        Set(ByVal value As UShort)
            _seModeValue = value
        End Set
    End Property

#End Region


#Region "Input Error"
    Public Event InputErrorChanged(ByVal state As Boolean)
    Private _InputError
    Public Property InputError() As Boolean
        Get
            Return _InputError
        End Get
        Set(ByVal value As Boolean)
            ' The property notification and the event are raised only on a real change.
            If value <> InputError Then
                _InputError = value
                NotifyPropertyChanged("InputError")
                RaiseEvent InputErrorChanged(value)
            End If

        End Set
    End Property

#End Region

#Region "FinDiff"
    ''' <summary>
    ''' Each range array is {min, max}, as SetToolTips indexes it; {0, 1} holds only until
    ''' SetFreqLimits replaces it.
    ''' </summary>
    Private _FinDiff As Double() = New Double() {0, 1}
    Public Property FinDiff() As Double()
        Get
            Return _FinDiff
        End Get
        Set(ByVal value As Double())
            _FinDiff = value
        End Set
    End Property
#End Region

#Region "FinSingle Ended"
    Private _FinSingleEnded As Double() = New Double() {0, 1}
    Public Property FinSingleEnded() As Double()
        Get
            Return _FinSingleEnded
        End Get
        Set(ByVal value As Double())
            _FinSingleEnded = value
        End Set
    End Property
#End Region

#Region "FinDCLVDS"
    Private _FinDcLvds As Double() = New Double() {0, 1}
    Public Property FinDcLvds() As Double()
        Get
            Return _FinDcLvds
        End Get
        Set(ByVal value As Double())
            _FinDcLvds = value
        End Set
    End Property
#End Region

#Region "BitFields"

    ''' <summary>
    ''' Last values read from the registers, so the handlers recompute only on change or when
    ''' ForceUpdate is set.
    ''' </summary>
    Public Property PowerDownBitfieldValue() As Boolean = False

    Public Property DifferentialBitfieldValue() As Boolean = False

    Public Property SingleEndedModeBitfieldValue() As UShort = 0

    Public Property DifferentialModeBitfieldValue() As UShort = 0

#End Region

#Region "Construction and inialization"
    Public Sub New(ByRef refinRef As refsContainer, ByRef bandRef As refsContainer)
        MyBase.New(refinRef, bandRef)


        ' Limits and tooltip are filled before any frequency check uses them.
        SetFreqLimits()

        MyBase.Name = "Ref"


    End Sub
    Protected Overrides Sub ConfigureEventDictionary()
        MyBase.ConfigureEventDictionary()
        EventConnections.Add(apiRef.receiver.ref_tdc_a_pd, New ViewModelEvent.Register_UpdatedEventHandler(AddressOf PowerDownBitfield))
        ' The mode register handler also reads the differential_mode and single_ended_mode_div1
        ' fields.
        EventConnections.Add(apiRef.receiver.mode, New ViewModelEvent.Register_UpdatedEventHandler(AddressOf DifferentialBitfield))

    End Sub
    ''' <summary>
    ''' Set receiver frequency limits
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub SetFreqLimits()
        MyBase.SetFreqLimits()
        With MainWindow.FreqLimits
            FinDiff = New Double() {.min.inputs.ref_diff, .max.inputs.ref_diff}
            FinSingleEnded = New Double() {.min.inputs.ref_se, .max.inputs.ref_se}
            FinDcLvds = New Double() {.min.inputs.ref_dc_lvds, .max.inputs.ref_dc_lvds}
        End With

        ' Rebuilt here so the tooltip shows the ranges just loaded.
        SetToolTips()
    End Sub

    Public Overrides Sub AddDividerReference(ByRef block As baseDivider)
        MyBase.AddDividerReference(block)
        ' The divider's handler follows this input's enable state.
        AddHandler EnableChanged, AddressOf block.EnableChanged
    End Sub
#End Region

    Public Overridable Sub CalcEnable()
        If PowerDown Then
            Enabled = False
            DifferentialEnable = False
        Else
            ' Example: Differential False with SingleEndedMode 3 gives False, SingleEndedMode 0
            ' gives True, and Differential True gives True for any mode.
            Enabled = Differential Or Not (SingleEndedMode = 3)

            DifferentialEnable = Differential
        End If


        ' Whenever the input is disabled, the demodulator is forced off.
        If HasDemod Then
            Demod.ForceDisable = Not Enabled
        End If
    End Sub

    Protected Overrides Sub SetEnable(ByVal state As Boolean)
        ' The enable state is inverted into the power-down bit: True writes "0" and False writes
        ' "1".
        apiRef.receiver.ref_tdc_a_pd.SetBitFieldValue(Hex(Convert.ToUInt16(Not state)))

    End Sub

    ''' <summary>
    ''' Picks the range by mode: differential DC_LVDS uses FinDcLvds, other differential modes use
    ''' FinDiff, and single-ended uses FinSingleEnded. InputError is set when CheckLimit fails.
    ''' </summary>
    Protected Sub CalcInputError()
        If Differential Then
            If DifferentialModeBitfieldValue = DiffMode.DC_LVDS Then
                InputError = Not CheckLimit(Freq, FinDcLvds)
            Else
                InputError = Not CheckLimit(Freq, FinDiff)
            End If

        Else
            InputError = Not CheckLimit(Freq, FinSingleEnded)
        End If

    End Sub
    Protected Sub CalcError()
        CalcInputError()
    End Sub

    Protected Sub SetToolTips()
        Dim inputString As String = "Diff Freq range: " + FormatFrequencyString(FinDiff(0)) + " - " + FormatFrequencyString(FinDiff(1)) + vbNewLine
        inputString += "DC LVDS Freq range: " + FormatFrequencyString(FinDcLvds(0)) + " - " + FormatFrequencyString(FinDcLvds(1)) + vbNewLine
        inputString += "SE Freq range: " + FormatFrequencyString(FinSingleEnded(0)) + " - " + FormatFrequencyString(FinSingleEnded(1))


        InputToolTip = inputString


    End Sub

    ''' <summary>
    ''' Re-broadcasts the current state so listeners resynchronise even when nothing changed.
    ''' </summary>
    Protected Overrides Sub TriggerOutgoingEvents()
        MyBase.TriggerOutgoingEvents()
        RaiseEvent DifferentialEnableChanged(DifferentialEnable)
        NotifyPropertyChanged("Differential")
    End Sub

    Protected Overrides Sub UpdateFreq()
        MyBase.UpdateFreq()
        ' Rechecks the range after the base class updates Freq.
        CalcError()
    End Sub

    Private Sub PowerDownBitfield(ByVal reg As Memory.Register)
        ' A bit value of 1 means powered down, the same encoding SetEnable writes.
        Dim value As Boolean = apiRef.receiver.ref_tdc_a_pd.BitField.Data = 1

        If (PowerDownBitfieldValue <> value) Or ForceUpdate Then
            PowerDownBitfieldValue = value
            PowerDown = value
            CalcEnable()
        End If
    End Sub
    Private Sub DifferentialBitfield(ByVal reg As Memory.Register)
        Dim errorTrig As Boolean = False
        Dim enableTrig As Boolean = False
        Dim value As Boolean = apiRef.receiver.mode.BitField.Data = ReceiverMode.Diff


        ' A receiver-mode change affects both enable and error; a differential-mode change affects
        ' only error; a single-ended-mode change affects only enable.
        If (DifferentialBitfieldValue <> value) Or ForceUpdate Then
            DifferentialBitfieldValue = value
            Differential = value
            enableTrig = True
            errorTrig = True
        End If


        Dim modevalue As UShort = apiRef.receiver.differential_mode.BitField.Data

        If (DifferentialModeBitfieldValue <> modevalue) Or ForceUpdate Then
            DifferentialModeBitfieldValue = modevalue
            errorTrig = True
        End If
        modevalue = apiRef.receiver.single_ended_mode_div1.BitField.Data
        If (SingleEndedModeBitfieldValue <> modevalue) Or ForceUpdate Then
            SingleEndedModeBitfieldValue = modevalue
            SingleEndedMode = modevalue
            enableTrig = True
        End If

        ' The flags make each recalculation run at most once per register update, enable before
        ' error.
        If enableTrig Then
            CalcEnable()
        End If
        If errorTrig Then
            CalcInputError()
        End If


    End Sub
End Class

''' <summary>
''' Functionality for then secondary ref channels
''' </summary>
''' <remarks></remarks>


Public Class RefSecondaryManager
    Inherits RefPrimaryManager
    ''' <summary>
    ''' Separate backing field for the overriding Differential; its setter only ever stores False.
    ''' </summary>
    Private _diffValue As Boolean = False
    Public Sub New(ByRef refinRef As refsContainer, ByRef bandRef As refsContainer)
        MyBase.New(refinRef, bandRef)

    End Sub
    ''' <summary>
    ''' Tests the cached mode bitfield rather than Differential, which is always False here. A
    ''' differential receiver mode therefore disables this input.
    ''' </summary>
    Public Overrides Sub CalcEnable()
        ' Don't allow disabeling if mode is set to AC-same as before

        If (PowerDown) Or DifferentialBitfieldValue Then
            Enabled = False

        Else
            Enabled = Not (SingleEndedMode = 3)

        End If

        If HasDemod Then
            Demod.ForceDisable = Not Enabled
        End If

    End Sub

    Protected Overrides Sub SetEnable(ByVal state As Boolean)
        MyBase.SetEnable(state)
        ' After the base class clears power-down, enabling also forces the receiver into
        ' single-ended mode.
        If state Then
            apiRef.receiver.mode.SetBitFieldValue(Hex(ReceiverMode.SE))
        End If
    End Sub



    ''' <summary>
    ''' Override setting differential mode
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Property Differential() As Boolean
        Get
            Return _diffValue
        End Get
        Set(ByVal value As Boolean)

            ' Only True gets past this check; it is still stored as False, DifferentialEnable is
            ' cleared, and bound views are told to reset to False.
            If value <> Differential Then
                _diffValue = False
                DifferentialEnable = False
                NotifyPropertyChanged("Differential")
            End If
        End Set
    End Property


End Class
