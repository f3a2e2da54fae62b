Imports Newtonsoft.Json
Imports System.ComponentModel
Imports DortaTor.Utility.ViewModelEvent
Imports DortaTor.Memory
Imports DortaTor.EvaluationSystem.Components
Imports AD9546.Components
Imports DortaTor.RegisterTable

''' <summary>
''' Mirrors the sysclk bitfields of apiRef into bindable properties. Setters only write a hex string
''' to a bitfield and never touch the cached values. The private handlers registered in
''' ConfigureEventDictionary copy each bitfield's data into its *BitfieldValue cache, raise the
''' matching events and recompute the PFD and VCO frequencies. A write therefore shows up in the
''' getters only after the bitfield's handler has run.
''' </summary>
Public Class SystemClockManager
    Inherits BaseManager

    ''' <summary>
    ''' Source of every bitfield this class writes from its setters and reads in its handlers;
    ''' ConfigureEventDictionary dereferences it, so it must be set first.
    ''' </summary>
    Private apiRef As sysclkContainer

    Public Event DoublerEnabledChanged(ByVal state As Boolean)
    Public Event DoublerChanged(ByVal selection As UInt16)

    ''' <summary>
    ''' The getter returns the cache filled by DoublerEnableBitfield, so reading it straight after a
    ''' set can still give the old value. The setter skips the write when the value equals that
    ''' cache; for example 1 is written as the string "1".
    ''' </summary>
    Public Property DoublerEnable As UInt16
        Get
            Return DoublerEnableBitfieldValue
        End Get
        Set(value As UInt16)
            If value <> Me.DoublerEnable Then
                apiRef.doubler_enable.SetBitFieldValue(Hex(value))
            End If
        End Set
    End Property

    Public Property MampEnable As UInt16
        Get
            Return MampEnableBitfieldValue
        End Get
        Set(value As UInt16)
            If value <> Me.MampEnable Then
                apiRef.mamp_enable.SetBitFieldValue(Hex(value))
            End If
        End Set
    End Property

    Public Event InputDivideEnabledChanged(ByVal state As Boolean)
    Public Event InputDivideUpdated(ByVal value As Double)
    ''' <summary>
    ''' Holds the real input ratio, such as 8, not the exponent stored in input_div_ratio; only
    ''' InputDivideBitfield assigns it.
    ''' </summary>
    Public Property InputDivide As Double = 1
    ' Re-definition of inputDivide and it's __str__

    Private _inputDivStr As String = "/1"

    ''' <summary>
    ''' Takes text such as "/8" and writes it to the exponent-coded register through
    ''' UpdateExpDivideValue. The getter returns _inputDivStr, which changes only when
    ''' InputDivideBitfield sees the new register value.
    ''' </summary>
    Property JDivide As String
        Set(value As String)
            Dim _value As Double = ExtractDivideValue(value, InputDivide)
            ' wrap the UpdateExpDivideValue function
            If _value <> InputDivide Then
                UpdateExpDivideValue(_value, apiRef.input_div_ratio)
                Exit Property
            End If
        End Set
        Get
            Return _inputDivStr

        End Get
    End Property

    Event FeedbackDivideUpdated(ByVal value As Double)
    Public Property FeedbackDivide As Double = 0
    Private _kStr As String = "/0"
    ''' <summary>
    ''' Same pattern as JDivide, but the parsed ratio is written linearly through UpdateDivideValue.
    ''' The getter shows "/0" until FeedbackDivideBitfield first runs.
    ''' </summary>
    Property KDivide As String
        Set(value As String)
            ' Unparsable input yields the current divide, so nothing is written.
            Dim _value As Double = ExtractDivideValue(value, FeedbackDivide)
            ' wrap the UpdateDivideValue function
            If _value <> FeedbackDivide Then
                Me.UpdateDivideValue(_value, apiRef.fb_div_ratio)
                Exit Property
            End If

        End Set
        Get
            Return _kStr

        End Get
    End Property

    Event LockedUpdated(ByVal state As Boolean)

    ''' <summary>
    ''' Read-only mirror of sysclk_status; it changes only through LockedBitfield.
    ''' </summary>
    Public ReadOnly Property Locked As UInt16
        Get
            Return LockedBitfieldValue
        End Get
    End Property
    Event StableUpdated(ByVal state As Boolean)

    Public ReadOnly Property Stable As UInt16
        Get
            Return StableBitfieldValue
        End Get
    End Property
    Public Event CalibrateUpdated(ByVal value As UInt16)

    ''' <summary>
    ''' Writes sysclk_calibrate_reg only when the value differs from the cache that
    ''' CalibrateBitfield keeps.
    ''' </summary>
    Public Property Calibrate As UInt16
        Set(value As UInt16)
            If value <> Me.Calibrate Then
                apiRef.sysclk_calibrate_reg.SetBitFieldValue(Hex(value))
            End If
        End Set
        Get
            Return CalibrateBitfieldValue
        End Get
    End Property
    Public Event VcoFrequencyChanged(ByVal freq As Double)
    ''' <summary>
    ''' VcoFrequency, PfdFrequency and their display strings are assigned only by CalcVcoFrequency.
    ''' </summary>
    Public Property VcoFrequency As Double = 0
    Public Property VcoFrequencyDisplay As String = "0"
    Public Property PfdFrequency As Double = 0
    Public Property PfdFrequencyDisplay As String = "0 Hz"
    Public Event InputErrorChanged(ByVal state As Boolean)
    ''' <summary>
    ''' Notifies bindings and raises InputErrorChanged only on a real change. Because _InputError
    ''' starts as Nothing and reads back as False, a first assignment of False raises nothing.
    ''' </summary>
    Public Property InputError As Boolean
        Get
            Return _InputError
        End Get
        Set(value As Boolean)
            If value <> InputError Then
                _InputError = value
                Me.NotifyPropertyChanged("InputError")
                RaiseEvent InputErrorChanged(value)
            End If
        End Set
    End Property
    Private _InputError

    ''' <summary>
    ''' Each array is a {minimum, maximum} pair, replaced by SetFreqLimits and passed to CheckLimit
    ''' and SetToolTips.
    ''' </summary>
    Public Property FinXtal As Double() = {0.0, 1.0}
    Public Property FinDirect As Double() = {0.0, 1.0}
    Public Property Fpfd As Double() = {0.0, 1.0}
    Public Property Fvco As Double() = {0.0, 1.0}
    ''' <summary>
    ''' Last values seen by the handlers. Each handler compares against its cache to ignore writes
    ''' that change nothing, unless ForceUpdate is set.
    ''' </summary>
    Property EnableBitfieldValue As UInt16 = 0
    Property DoublerEnableBitfieldValue As UInt16 = 0
    Property MampEnableBitfieldValue As UInt16 = 0
    Property InputDivideBitfieldValue As UInt16 = 0
    Property FeedbackDivideBitfieldValue As UInt16 = 0
    Property ReferenceFrequencyBitfieldValue As UInt64 = 0
    Property LockedBitfieldValue As UInt16 = 0
    Property StableBitfieldValue As UInt16 = 0
    Property CalibrateBitfieldValue As UInt16 = 0
    Property CalibrateAllBitfieldValue As UInt16 = 0
    ''' <summary>
    ''' apiRef and chipRef are assigned before ConfigureEventDictionary because that method reads
    ''' bitfields from both. InitializeEvents is called only after the dictionary is filled.
    ''' </summary>
    Public Sub New(ByRef sysclkRef As sysclkContainer, ByRef chip As Container)
        ' Set the instance name to SystemClock to match the API
        Me.Name = "SystemClock"
        Me.apiRef = sysclkRef
        Me.chipRef = chip


        ConfigureEventDictionary()
        SetBitfieldLimits()

        SetFreqLimits()

        InitializeEvents()


    End Sub


    ''' <summary>
    ''' Pairs each bitfield with the private handler that refreshes its cache. The base entries are
    ''' added first.
    ''' </summary>
    Protected Overrides Sub ConfigureEventDictionary()
        MyBase.ConfigureEventDictionary()

        ' Chip-level Events 
        EventConnections.Add(apiRef.doubler_enable, AddressOf DoublerEnableBitfield)
        EventConnections.Add(apiRef.input_div_ratio, AddressOf InputDivideBitfield)
        EventConnections.Add(apiRef.fb_div_ratio, AddressOf FeedbackDivideBitfield)
        EventConnections.Add(apiRef.ref_freq, AddressOf ReferenceFrequencyBitfield)
        EventConnections.Add(apiRef.mamp_enable, AddressOf MampEnableBitfield)
        EventConnections.Add(apiRef.sysclk_status, AddressOf LockedBitfield)
        EventConnections.Add(apiRef.sysclk_stable, AddressOf StableBitfield)
        EventConnections.Add(apiRef.sysclk_calibrate_reg, AddressOf CalibrateBitfield)


        ' And these are Chip-level registers which encroach on our control
        EventConnections.Add(chipRef.all_calibrate_reg, AddressOf CalibrateAllBitfield)
    End Sub
    ''' <summary>
    ''' Assigning the Double to a UInt64 rounds it to a whole number. The result is then clamped to
    ''' the bitfield's display range, and the display offset is subtracted to give the raw code. For
    ''' example, 12.6 becomes 13, and with an offset of 1 the code written is 12.
    ''' </summary>
    Public Sub UpdateDivideValue(ByVal divide As Double, ByVal ref As BitFieldContainer)

        ' Determine the display offset
        Dim rangeSettings As DortaTor.Memory.BitFields.RangeUISettings

        ' this is a bit hacky.  Should add these to the divider controls...
        rangeSettings = ref.BitField.UISettings

        Dim registerCode As UInt64

        ' Range Check, rounding
        registerCode = divide
        registerCode = Math.Max(registerCode, rangeSettings.DisplayMinimum)
        registerCode = Math.Min(registerCode, rangeSettings.DisplayMaximum)
        registerCode = registerCode - rangeSettings.DisplayOffset

        ' Convert to hex
        ref.SetBitFieldValue(Hex(registerCode))
    End Sub
    ''' <summary>
    ''' The loop finds the smallest exponent e with 2^e &gt;= divide, so non-powers of two round up.
    ''' For 8 the remainder goes 8, 4, 2, 1, giving 3. For 5 it goes 5, 3, 2, 1, also giving 3,
    ''' which means 8. Any divide of 1 or less gives 0. The exponent is then clamped and offset just
    ''' as in UpdateDivideValue.
    ''' </summary>
    Sub UpdateExpDivideValue(ByVal divide As Double, ByVal ref As BitFieldContainer)

        ' Determine the display offset
        Dim rangeSettings As DortaTor.Memory.BitFields.RangeUISettings

        ' this is a bit hacky.  Should add these to the divider controls...
        rangeSettings = ref.BitField.UISettings

        Dim remaining As UInt64 = divide
        Dim exp_divide As UInt16 = 0

        While remaining > 1
            exp_divide += 1
            remaining = (remaining + 1) >> 1
        End While

        ' Range Check, rounding
        exp_divide = Math.Max(exp_divide, rangeSettings.DisplayMinimum)
        exp_divide = Math.Min(exp_divide, rangeSettings.DisplayMaximum)
        exp_divide = exp_divide - rangeSettings.DisplayOffset

        ' Update Divider Register
        ref.SetBitFieldValue(Hex(exp_divide))
    End Sub

    ''' <summary>
    ''' Strips '/' from both ends, parses the rest as a decimal number and takes its absolute value,
    ''' so "/-4" gives 4. Text that cannot be parsed, or Nothing, returns current, which makes the
    ''' caller skip the write. Exceptions other than the two caught, such as overflow, still
    ''' propagate.
    ''' </summary>
    Protected Function ExtractDivideValue(ByVal user_in As String, ByVal current As Double) As Double
        Dim ret_value As Double = current
        Try
            ' Extract hex value from user friendly string
            ret_value = Convert.ToDouble(Math.Abs(Convert.ToDecimal(user_in.Trim("/"c))))
        Catch ex As System.FormatException
        Catch ex As System.NullReferenceException
        End Try

        Return ret_value
    End Function

    ''' <summary>
    ''' Flips between 0 and 1 based on the cached value. Like any setter, the visible value changes
    ''' only after DoublerEnableBitfield runs.
    ''' </summary>
    Public Sub ToggleInputMux()

        ' Toggle through the range of available muxings   
        DoublerEnable = (DoublerEnable + 1) Mod 2
    End Sub

    Protected Sub SetBitfieldLimits()

    End Sub
    ''' <summary>
    ''' FreqMin and FreqMax always take the direct-input limits, even when the crystal range applies
    ''' to the error check. The tooltip is rebuilt so it shows the new ranges.
    ''' </summary>
    Public Sub SetFreqLimits()

        Dim limits = MainWindow.FreqLimits
        Me.FreqMin = limits.min.sysclk.fin
        Me.FreqMax = limits.max.sysclk.fin
        Me.FinXtal = New Double() {limits.min.sysclk.xtal, limits.max.sysclk.xtal}
        Me.FinDirect = New Double() {limits.min.sysclk.fin, limits.max.sysclk.fin}
        Me.Fpfd = New Double() {limits.min.sysclk.pfd, limits.max.sysclk.pfd}
        Me.Fvco = New Double() {limits.min.sysclk.vco, limits.max.sysclk.vco}

        Call Me.SetToolTips()

    End Sub
    ''' <summary>
    ''' Writes ref_freq only when Freq lies within [FreqMin, FreqMax]; otherwise the register keeps
    ''' its old value. Freq is scaled by Globals.MHz_to_Hz and then by 1000, rounded to a UInt64 and
    ''' written as hex.
    ''' </summary>
    Protected Sub CalcReferenceFrequency()
        ' Convert frequency to Hz
        If Me.Freq <= Me.FreqMax And Me.Freq >= Me.FreqMin Then
            Dim ref_freq As UInt64

            ref_freq = Me.Freq * Globals.MHz_to_Hz * 1000

            apiRef.ref_freq.SetBitFieldValue(Hex(ref_freq))


        End If


    End Sub
    ''' <summary>
    ''' The valid input range depends on MampEnable: 1 selects the crystal range, and any other
    ''' value selects the direct range.
    ''' </summary>
    Protected Sub CalcInputError()
        ' check for error in freq_in versus valid range.

        If Me.MampEnable = 1 Then
            Me.InputError = Not (CheckLimit(Freq, Me.FinXtal))
        Else
            Me.InputError = Not (CheckLimit(Freq, Me.FinDirect))
        End If

    End Sub
    Protected Sub CalcError()
        CalcInputError()
    End Sub
    ''' <summary>
    ''' An enabled doubler overrides the input divide. With Freq 50 and the doubler on, the PFD is
    ''' 100 and a feedback divide of 20 gives a VCO of 2000. With the doubler off and J = 4, the PFD
    ''' is 12.5 and the VCO is 250. Until FeedbackDivideBitfield runs, FeedbackDivide is 0, so the
    ''' VCO reads 0.
    ''' </summary>
    Protected Sub CalcVcoFrequency()

        ' Determine pfd frequency
        If Me.DoublerEnable Then
            Me.PfdFrequency = Me.Freq * 2
        Else
            Me.PfdFrequency = Me.Freq / Me.InputDivide
        End If

        ' Determine vco frequency
        Me.VcoFrequency = Me.PfdFrequency * Me.FeedbackDivide

        ' And the Display strings...
        Me.PfdFrequencyDisplay = FormatFrequencyString(Me.PfdFrequency)
        Me.VcoFrequencyDisplay = FormatFrequencyString(Me.VcoFrequency)

        RaiseEvent VcoFrequencyChanged(Me.VcoFrequency)

        ' Only the display strings are notified, not the numeric PfdFrequency and VcoFrequency
        ' properties.
        Me.NotifyPropertyChanged("PfdFrequencyDisplay")
        Me.NotifyPropertyChanged("VcoFrequencyDisplay")

    End Sub
    Protected Sub SetToolTips()
        ' configure tooltips for ui display
        Dim msg As String

        msg = "Freq range: " + FormatFrequencyString(FinDirect(0)) + " - " + FormatFrequencyString(FinDirect(1)) + vbCrLf
        msg = msg & "XTAL Freq range: " + FormatFrequencyString(FinXtal(0)) + " - " + FormatFrequencyString(FinXtal(1))

        Me.InputToolTip = msg

    End Sub
    ''' <summary>
    ''' The base update runs first. The register write, the VCO recalculation and the error check
    ''' follow from the new Freq.
    ''' </summary>
    Protected Overrides Sub UpdateFreq()
        MyBase.UpdateFreq()

        ' set reference frequency
        CalcReferenceFrequency()

        ' update Vco Frequency
        CalcVcoFrequency()

        ' Update error status
        CalcError()

    End Sub

    ''' <summary>
    ''' Turning the doubler on also sets MampEnable to 1, and MampEnableBitfield clears the doubler
    ''' when MampEnable becomes 0. Together these keep a nonzero doubler paired with MampEnable = 1.
    ''' InputDivideEnabledChanged reports True only while the doubler is off, because
    ''' CalcVcoFrequency ignores InputDivide when it is on.
    ''' </summary>
    Private Sub DoublerEnableBitfield(ByVal reg As DortaTor.Memory.Register)
        Dim _value As UInt16

        _value = apiRef.doubler_enable.BitField.Data


        ' Compare for no-effect writes
        If _value <> Me.DoublerEnableBitfieldValue Or ForceUpdate Then
            ' Get the selected index
            Me.DoublerEnableBitfieldValue = _value

            If _value Then
                Me.MampEnable = 1
            End If

            RaiseEvent DoublerChanged(_value)
            RaiseEvent DoublerEnabledChanged(_value)
            RaiseEvent InputDivideEnabledChanged(_value = 0)

            ' Update VCO Frequency
            CalcVcoFrequency()

        End If
    End Sub
    ''' <summary>
    ''' The register holds a power-of-two exponent, so a code of 3 yields a divide of 8. The cache
    ''' stores this ratio, not the raw code.
    ''' </summary>
    Private Sub InputDivideBitfield(ByVal reg As DortaTor.Memory.Register)
        Dim _value As UInt16

        ' Extract exponential hex value from bitfield
        _value = apiRef.input_div_ratio.BitField.Data

        ' Convert from exponential to ...
        _value = 2 ^ _value

        ' Compare for no-effect writes
        If _value <> Me.InputDivideBitfieldValue Or ForceUpdate Then
            Me.InputDivideBitfieldValue = _value

            Me.InputDivide = _value
            _inputDivStr = FormatDivideDisplay(_value)
            Me.NotifyPropertyChanged("JDivide")
            RaiseEvent InputDivideUpdated(_value)


            ' Update VCO Frequency
            CalcVcoFrequency()


        End If
    End Sub
    ''' <summary>
    ''' The raw bitfield value is used directly as the feedback ratio and as its display text, with
    ''' no offset added back.
    ''' </summary>
    Private Sub FeedbackDivideBitfield(ByVal reg As DortaTor.Memory.Register)
        Dim _value As UInt16

        ' Extract hex value from bitfield
        _value = apiRef.fb_div_ratio.BitField.Data

        ' Compare for no-effect writes
        If _value <> Me.FeedbackDivideBitfieldValue Or ForceUpdate Then
            Me.FeedbackDivideBitfieldValue = _value

            Me.FeedbackDivide = _value
            _kStr = FormatDivideDisplay(_value)
            Me.NotifyPropertyChanged("KDivide")
            RaiseEvent FeedbackDivideUpdated(_value)

            ' Update VCO Frequency
            CalcVcoFrequency()
        End If
    End Sub
    ''' <summary>
    ''' Only refreshes the cache; nothing is recalculated or notified here.
    ''' </summary>
    Private Sub ReferenceFrequencyBitfield(ByVal reg As DortaTor.Memory.Register)
        Dim _value As UInt64

        ' Convert to requested units...
        _value = apiRef.ref_freq.BitField.Data

        ' Compare for no-effect writes
        If _value <> Me.ReferenceFrequencyBitfieldValue Or ForceUpdate Then
            Me.ReferenceFrequencyBitfieldValue = _value

        End If
    End Sub
    ''' <summary>
    ''' The allowed input range follows MampEnable, so the error check is rerun. Writing
    ''' DoublerEnable = 0 is skipped when the doubler is already off.
    ''' </summary>
    Private Sub MampEnableBitfield(ByVal reg As DortaTor.Memory.Register)
        Dim _value As UInt16

        ' Convert to requested units...
        _value = apiRef.mamp_enable.BitField.Data


        ' Compare for no-effect writes
        If _value <> Me.MampEnableBitfieldValue Or ForceUpdate Then
            Me.MampEnableBitfieldValue = _value


            If _value = 0 Then
                ' If Doubler is enabled, must force disable
                Me.DoublerEnable = 0
            End If

            CalcError()
            Me.NotifyPropertyChanged("MampEnable")
        End If
    End Sub
    ''' <summary>
    ''' The event takes a Boolean, so any nonzero status is passed as True.
    ''' </summary>
    Private Sub LockedBitfield(ByVal reg As DortaTor.Memory.Register)
        Dim _value As UInt16

        ' Convert to requested units...
        _value = apiRef.sysclk_status.BitField.Data


        ' Compare for no-effect writes
        If _value <> Me.LockedBitfieldValue Or ForceUpdate Then
            Me.LockedBitfieldValue = _value
            Me.NotifyPropertyChanged("Locked")
            RaiseEvent LockedUpdated(_value)
        End If
    End Sub
    ''' <summary>
    ''' Same pattern as LockedBitfield, driven by sysclk_stable.
    ''' </summary>
    Private Sub StableBitfield(ByVal reg As DortaTor.Memory.Register)
        Dim _value As UInt16

        ' Convert to requested units...
        _value = apiRef.sysclk_stable.BitField.Data


        ' Compare for no-effect writes
        If _value <> Me.StableBitfieldValue Or ForceUpdate Then
            Me.StableBitfieldValue = _value
            Me.NotifyPropertyChanged("Stable")
            RaiseEvent StableUpdated(_value)
        End If
    End Sub
    ''' <summary>
    ''' Keeps the cache that the Calibrate getter and setter compare against.
    ''' </summary>
    Private Sub CalibrateBitfield(ByVal reg As DortaTor.Memory.Register)
        Dim _value As UInt16

        ' Convert to requested units...
        _value = apiRef.sysclk_calibrate_reg.BitField.Data


        ' Compare for no-effect writes
        If _value <> Me.CalibrateBitfieldValue Or ForceUpdate Then
            Me.CalibrateBitfieldValue = _value

            Me.NotifyPropertyChanged("Calibrate")
            RaiseEvent CalibrateUpdated(_value)

        End If
    End Sub
    ''' <summary>
    ''' The chip-wide calibrate bitfield raises the same CalibrateUpdated event as the sysclk one.
    ''' It keeps its own cache and does not notify the Calibrate property.
    ''' </summary>
    Private Sub CalibrateAllBitfield(ByVal reg As DortaTor.Memory.Register)
        Dim _value As UInt16

        ' Convert to requested units...
        _value = chipRef.all_calibrate_reg.BitField.Data


        ' Compare for no-effect writes
        If _value <> Me.CalibrateAllBitfieldValue Or ForceUpdate Then
            Me.CalibrateAllBitfieldValue = _value
            ' Should verify that this updates digital lock detect properly and consistently...
            RaiseEvent CalibrateUpdated(_value)
        End If
    End Sub

End Class
