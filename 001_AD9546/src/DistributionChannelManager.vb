' Keeps the view-model of one distribution output channel in step with its device bit fields. Each
' register-update event reaches a bit-field handler, which caches the raw value and, only when it
' changed or ForceUpdate is set, recomputes the divide, output frequency, modulator frequency,
' enable state and error flags before notifying the UI. UI edits run the other way: text setters
' parse the input, split it into integer and half divide, clamp it to the bit field's display
' range and write it as hex. The display is then refreshed by the handlers rather than by the
' setters. The constructor must pick the bit fields before ConfigureEventDictionary wires them.
Imports AD9546.EmeraldCommon
Imports DortaTor.Memory
Imports System.Numerics

Public Class DistributionChannelManager
    Inherits BaseManager

#Region "Shared Properties"
    ''' <summary>
    ''' Channel container that supplies the power-down register and the distribution block; set once
    ''' in the constructor.
    ''' </summary>
    Protected channelRef As channelContainer
    Private genRef As channel_distributionContainer
    ''' <summary>
    ''' Divider entry taken at index times two, so channel index 0, 1, 2 maps to divider 0, 2, 4.
    ''' </summary>
    Private divRef As channel_distribution_dividerContainer
    ''' <summary>
    ''' modEn and modCount are assigned only when HasModulator is true, and only then are their
    ''' handlers wired.
    ''' </summary>
    Private modEn As BitFieldContainer
    Private modCount As BitFieldContainer

#End Region

#Region "Output Frequency and Divide Value Properties"
    ''' <summary>
    ''' Overwritten in the constructor from Globals.HasFeedbackTags before any bit field is chosen.
    ''' </summary>
    Private _HasModulator As Boolean = True
    Public Property HasModulator As Boolean
        Get
            Return _HasModulator
        End Get
        Set(value As Boolean)
            _HasModulator = value
        End Set
    End Property

    Private _OutputFrequency As Double = 0
    Public Property OutputFrequency As Double
        Get
            Return _OutputFrequency
        End Get

        Set(ByVal value As Double)
            _OutputFrequency = value
        End Set
    End Property
    Private _OutputFrequencyDisplay As String = "0"
    Public Property OutputFrequencyDisplay As String
        Get
            Return _OutputFrequencyDisplay
        End Get
        Set(value As String)
            _OutputFrequencyDisplay = value
        End Set
    End Property

    Private _DivideValue As Double = 0
    Public Property DivideValue As Double
        Get
            Return _DivideValue
        End Get
        Set(value As Double)
            _DivideValue = value
        End Set
    End Property

    Private _divStr As String = "0"
    Public Property Divide As String
        Get
            Return _divStr
        End Get
        Set(value As String)
            ' Text that cannot be parsed comes back as the current divide. Nothing is written
            ' when the parsed value equals the current one.
            Dim d As Double = ExtractDivideValue(value, DivideValue)
            If (d <> DivideValue) Then
                CalcDividerUpdate(d)
            End If
        End Set
    End Property
    Public Property DivideUntagged As String
        Get
            ' Same text as Divide with a leading slash, for example "/5.5".
            Return "/" & Divide
        End Get
        Set(value As String)
            Divide = value
        End Set
    End Property

    Private _TotalDivideDisplay As String = "/1"
    Public Property TotalDivideDisplay As String
        Get
            Return _TotalDivideDisplay
        End Get
        Set(value As String)
            _TotalDivideDisplay = value
        End Set
    End Property

    Private _divide As Double = 1
    Public Event TotalDivideUpdated(Divide As Double)
    Public Property TotalDivide As Double
        Get
            Return _divide
        End Get
        Set(value As Double)
            ' Equal values exit early, so no TotalDivideUpdated event or display refresh fires for
            ' a repeated divide.
            If (value = _divide) Then Exit Property
            _divide = value
            TotalDivideDisplay = FormatDivideDisplay(value)
            RaiseEvent TotalDivideUpdated(Me.TotalDivide)
            NotifyPropertyChanged("TotalDivideDisplay")
        End Set
    End Property
    ''' <summary>
    ''' Builds the effective divide from the cached integer and half-divide bit fields, for example
    ''' integer 5 with half 1 gives 5.5. It then pushes the text, the total divide and the output
    ''' frequency in that order, because CalcOutputFrequency reads TotalDivide.
    ''' </summary>
    Protected Sub CalcDivide()
        Dim divider As Double = IntegerDivideBitfieldValue
        ' A zero integer divide is shown as divide 1 with ForceDisable set, so the output
        ' frequency is never divided by zero here.
        If divider = 0 Then
            divider = 1
            ForceDisable = True
        Else
            ForceDisable = False
            If HalfDivideBitfieldValue <> 0US Then divider += 0.5
        End If
        DivideValue = divider
        _divStr = (FormatEmbeddedDivide(divider))
        NotifyPropertyChanged("Divide")
        NotifyPropertyChanged("DivideUntagged")
        TotalDivide = divider
        CalcOutputFrequency()
    End Sub
    Public Event DriverEnableUpdated(state As Boolean)
    Public Property DriverEnable As Boolean
        Get
            ' The driver counts as enabled only while its power-down bit field reads zero.
            Return DriverPowerDownBitfieldValue = 0
        End Get
        Set(value As Boolean)
            If value <> DriverEnable Then
                ' Not value converted to UInt16 writes 1 to power the driver down and 0 to enable
                ' it.
                divRef.dist_ctrl_drv_a_pd.SetBitFieldValue(Hex(Convert.ToUInt16(Not value)))
            End If
        End Set
    End Property
#End Region

#Region "Modulator Properties"
    Public Event ModulatorEnableUpdated(state As Boolean)
    Private _modEnState As Boolean = False
    ''' <summary>
    ''' Derived state: true only when both the driver and the modulator are enabled, set by
    ''' CalcModulatorEnable.
    ''' </summary>
    Public Property ModulatorEnableState As Boolean
        Get
            Return _modEnState
        End Get
        Set(value As Boolean)
            If (value <> ModulatorEnableState) Then
                _modEnState = value
                NotifyPropertyChanged("ModulatorEnableState")
                RaiseEvent ModulatorEnableUpdated(value)
            End If
        End Set
    End Property
    Public Property ModulatorEnable() As UShort
        Get
            Return ModulatorEnableBitfieldValue
        End Get
        Set(ByVal value As UShort)
            If value <> ModulatorEnable Then
                modEn.SetBitFieldValue(Hex(value))
            End If
        End Set
    End Property

    Private _ModulatorFrequency As Double = 0
    Public Property ModulatorFrequency As Double
        Get
            Return _ModulatorFrequency
        End Get
        Set(ByVal value As Double)
            _ModulatorFrequency = value
        End Set
    End Property
    Private _ModulatorFrequencyDisplay As String = "0"
    Public Property ModulatorFrequencyDisplay As String
        Get
            Return _ModulatorFrequencyDisplay
        End Get
        Set(value As String)
            _ModulatorFrequencyDisplay = value
        End Set
    End Property


    Public Event ModulatorCountUpdated(Count As Double)
    Private _ModulatorCountValue As Double = 0
    Public Property ModulatorCountValue As Double
        Get
            Return _ModulatorCountValue
        End Get
        Set(value As Double)
            _ModulatorCountValue = value
        End Set
    End Property
    Private _countStr As String = "0"
    Public Property ModulatorCount As String
        Get
            Return _countStr
        End Get
        Set(value As String)
            ' The current count string is the fallback, so unparsable text leaves the count
            ' unchanged and nothing is written.
            Dim d As Double = ExtractDivideValue(value, CDbl(ModulatorCount))
            If (d <> CDbl(ModulatorCount)) Then
                ' The count goes through the same clamp-and-offset path as the divide, but into
                ' the modulator counter bit field.
                UpdateDivideValue(d, modCount)
            End If
        End Set
    End Property

    Private _ModulatorCountError As Boolean = False
    Public Property ModulatorCountError As Boolean
        Get
            Return _ModulatorCountError
        End Get
        Set(value As Boolean)
            If value <> ModulatorCountError Then
                _ModulatorCountError = value
                ' Both error setters notify the combined ModulatorError name, since the UI binds
                ' to the OR of the two flags.
                NotifyPropertyChanged("ModulatorError")
                RaiseEvent ModulatorErrorChanged(ModulatorError)
            End If
        End Set
    End Property

    Private _ModulatorDeviationError As Boolean = False
    Public Property ModulatorDeviationError As Boolean
        Get
            Return _ModulatorDeviationError
        End Get
        Set(value As Boolean)
            If value <> ModulatorDeviationError Then
                _ModulatorDeviationError = value
                NotifyPropertyChanged("ModulatorError")
                RaiseEvent ModulatorErrorChanged(ModulatorError)
            End If
        End Set
    End Property

    Public Event ModulatorErrorChanged(state As Boolean)
    Public ReadOnly Property ModulatorError As Boolean
        Get
            Return ModulatorCountError Or ModulatorDeviationError
        End Get
    End Property
#End Region

#Region "Tooltips"
    Private _ModulatorToolTip As String = ""
    Public Property ModulatorToolTip As String
        Get
            Return _ModulatorToolTip
        End Get
        Set(value As String)
            _ModulatorToolTip = value
        End Set
    End Property

#End Region

#Region "Raw Bitfield builders"
    ''' <summary>
    ''' Raw copies of the last bit-field reads; handlers compare against them to skip unchanged
    ''' updates.
    ''' </summary>
    Private _PowerDownBitfieldValue As UShort = 0US
    Private _DriverPowerDownBitfieldValue As UShort = 0US
    Private _IntegerDivideBitfieldValue As UInteger = 0UI
    Private _HalfDivideBitfieldValue As UShort = 0US
    Private _ModulatorEnableBitfieldValue As UShort = 0US
    Private _ModulatorCountBitfieldValue As UInteger = 0UI
    Private _ModulatorDeviationBitfieldValue As UShort = 0US

    Public Property PowerDownBitfieldValue As UShort
        Get
            Return _PowerDownBitfieldValue
        End Get
        Set(value As UShort)
            _PowerDownBitfieldValue = value
        End Set
    End Property
    Public Property DriverPowerDownBitfieldValue As UShort
        Get
            Return _DriverPowerDownBitfieldValue
        End Get
        Set(value As UShort)
            _DriverPowerDownBitfieldValue = value
        End Set
    End Property
    Public Property IntegerDivideBitfieldValue As UInteger
        Get
            Return _IntegerDivideBitfieldValue
        End Get
        Set(value As UInteger)
            _IntegerDivideBitfieldValue = value
        End Set
    End Property
    Public Property HalfDivideBitfieldValue As UShort
        Get
            Return _HalfDivideBitfieldValue
        End Get
        Set(value As UShort)
            _HalfDivideBitfieldValue = value
        End Set
    End Property
    Public Property ModulatorEnableBitfieldValue As UShort
        Get
            Return _ModulatorEnableBitfieldValue
        End Get
        Set(value As UShort)
            _ModulatorEnableBitfieldValue = value
        End Set
    End Property
    Public Property ModulatorCountBitfieldValue As UInteger
        Get
            Return _ModulatorCountBitfieldValue
        End Get
        Set(value As UInteger)
            _ModulatorCountBitfieldValue = value
        End Set
    End Property
    Public Property ModulatorDeviationBitfieldValue As UShort
        Get
            Return _ModulatorDeviationBitfieldValue
        End Get
        Set(value As UShort)
            _ModulatorDeviationBitfieldValue = value
        End Set
    End Property
#End Region

    Public Sub New(ByRef chRef As channelContainer, index As UShort)
        Me.channelRef = chRef
        Me.genRef = channelRef.distribution
        Me.divRef = channelRef.distribution.divider(index * 2US)

        HasModulator = Global.AD9546.Globals.HasFeedbackTags()
        If HasModulator Then
            If index = 0 Then
                modEn = genRef.mod_en_a
                modCount = genRef.mod_counter_a
            ElseIf index = 1 Then
                modEn = genRef.mod_en_b
                modCount = genRef.mod_counter_b
            Else
                modEn = genRef.mod_en_c
                modCount = genRef.mod_counter_c
            End If
        End If

        ' Order matters: event wiring needs divRef, modEn and modCount set above, and
        ' InitializeEvents runs after the limits are in place.
        ConfigureEventDictionary()
        SetBitfieldLimits()
        SetFreqLimits()
        InitializeEvents()
    End Sub

    Protected Overrides Sub ConfigureEventDictionary()
        MyBase.ConfigureEventDictionary()
        ' Each entry maps a bit field to the handler that refreshes the cached value when that
        ' register updates.
        EventConnections.Add(channelRef.pd_reg, New ViewModelEvent.Register_UpdatedEventHandler(AddressOf PowerDownBitfield))
        EventConnections.Add(divRef.dist_ctrl_drv_a_pd, New ViewModelEvent.Register_UpdatedEventHandler(AddressOf DriverPowerDownBitfield))
        EventConnections.Add(divRef.divide, New ViewModelEvent.Register_UpdatedEventHandler(AddressOf IntegerDivideBitfield))
        EventConnections.Add(divRef.half_divide, New ViewModelEvent.Register_UpdatedEventHandler(AddressOf HalfDivideBitfield))
        If HasModulator Then
            EventConnections.Add(modEn, New ViewModelEvent.Register_UpdatedEventHandler(AddressOf ModulatorEnableBitfield))
            EventConnections.Add(modCount, New ViewModelEvent.Register_UpdatedEventHandler(AddressOf ModulatorCountBitfield))
            EventConnections.Add(genRef.mod_step, New ViewModelEvent.Register_UpdatedEventHandler(AddressOf ModulatorDeviationBitfield))
        End If
    End Sub

    Protected Overrides Sub TriggerOutgoingEvents()
        ' Re-raises the derived modulator state because it has no bit field of its own for the
        ' base class to replay.
        RaiseEvent ModulatorEnableUpdated(ModulatorEnableState)
        MyBase.TriggerOutgoingEvents()
    End Sub

    ''' <summary>
    ''' Rounds the value to a whole number, clamps it to the bit field's display range, then
    ''' subtracts the display offset to get the raw value. For example, with a hypothetical range of
    ''' 1 to 255 and offset 1, an input of 300 becomes 255 and is written as raw 254.
    ''' </summary>
    Public Sub UpdateDivideValue(ByVal divide As Double, ByVal ref As BitFieldContainer)
        Dim rangeSettings As DortaTor.Memory.BitFields.RangeUISettings = ref.BitField.UISettings
        Dim d As ULong = CULng(divide)
        ' do bounds check 
        d = CULng(Math.Max(d, rangeSettings.DisplayMinimum))
        d = CULng(Math.Min(d, rangeSettings.DisplayMaximum))
        ' make sure to remove any offset just in case 
        d = CULng(d - rangeSettings.DisplayOffset)
        ref.SetBitFieldValue(Hex(d))
    End Sub
    ''' <summary>
    ''' Returns the parsed magnitude of the user's text, or current when it cannot be parsed.
    ''' </summary>
    Protected Function ExtractDivideValue(user_in As String, current As Double) As Double
        Dim retVal As Double = current
        Try
            ' Slashes are stripped from both ends and the sign is dropped, so "/-4" reads as 4.
            ' Format and null errors leave the result at current.
            retVal = Convert.ToDouble(Math.Abs(Convert.ToDecimal(user_in.Trim("/"c))))
        Catch fe As FormatException
        Catch ne As NullReferenceException
        End Try
        Return retVal
    End Function

    ' triggered from the UI.
    Public Sub ToggleDriverEnable()
        DriverEnable = Not DriverEnable
    End Sub

    Public Sub ToggleModulatorEnable()
        ' Flips 0 to 1 and 1 to 0; any other nonzero value becomes 1 or 0 by its parity.
        ModulatorEnable = CUShort((ModulatorEnable + 1) Mod 2)
    End Sub

    Protected Sub SetBitfieldLimits()
    End Sub

    Public Sub SetFreqLimits()
        ' The output frequency limits come from the shared distribution fout limits, and the
        ' tooltip is rebuilt because it quotes FreqMin.
        With MainWindow.FreqLimits
            FreqMin = .min.dist.fout
            FreqMax = .max.dist.fout
        End With
        SetToolTips()
    End Sub

    ''' <summary>
    ''' Splits a divide into integer and half parts through half steps. For 7.5, halfSteps is 15,
    ''' which is odd, so half_divide is 1 and the integer part is 15 \ 2 = 7. Input off the half
    ''' grid rounds first, so 7.3 gives 14.6, which rounds to 15, and is written as 7 and a half.
    ''' </summary>
    Protected Sub CalcDividerUpdate(ByVal value As Double)
        Dim halfSteps As ULong = CULng(value * 2.0)
        Dim half_divide As UShort = 0
        If halfSteps Mod 2 <> 0 Then
            half_divide = 1
        End If
        halfSteps = halfSteps \ 2
        ' The integer part is clamped and written before the half flag; each write raises its own
        ' handler, which recomputes the divide.
        UpdateDivideValue(halfSteps, divRef.divide)
        divRef.half_divide.SetBitFieldValue(Hex(half_divide))
    End Sub

    Protected Sub CalcModulatorEnable()
        ' Mirrors the enable state that the UI shows: modulator on only while the driver is also
        ' enabled.
        ModulatorEnableState = Me.DriverEnable And (ModulatorEnable <> 0US)
    End Sub

    ''' <summary>
    ''' Divides the channel input frequency by the total divide, for example 100 MHz / 2.5 = 40 MHz.
    ''' The modulator frequency is then refreshed because it depends on this result.
    ''' </summary>
    Protected Sub CalcOutputFrequency()
        If TotalDivide <> 0 Then
            OutputFrequency = Freq / TotalDivide
        Else
            OutputFrequency = 0
        End If
        OutputFrequencyDisplay = FormatFrequencyString(OutputFrequency)
        NotifyPropertyChanged("OutputFrequencyDisplay")
        CalcModulatorFrequency()
    End Sub
    Protected Sub CalcModulatorFrequency()
        ' F_mod = (F_out / M_count)
        If ModulatorCountValue <> 0 Then
            ModulatorFrequency = OutputFrequency / ModulatorCountValue
        End If
        ModulatorFrequencyDisplay = FormatFrequencyString(ModulatorFrequency)
        NotifyPropertyChanged("ModulatorFrequencyDisplay")
    End Sub

    Protected Sub CalcModulatorCountError()
        ' CNT >= 6
        ' N >= 8
        If (ModulatorCountValue < 6) Or (IntegerDivideBitfieldValue < 8) Then
            ModulatorCountError = True
        Else
            ModulatorCountError = False
        End If
    End Sub
    Protected Sub CalcModulatorDeviationError()
        ' M_Dev < M_Div
        If (ModulatorDeviationBitfieldValue >= IntegerDivideBitfieldValue) Then
            ModulatorDeviationError = True
        Else
            ModulatorDeviationError = False
        End If
    End Sub
    Protected Sub CalcModulatorError()
        ' Both checks run here because both read the integer divide, which IntegerDivideBitfield
        ' has just changed.
        CalcModulatorCountError()
        CalcModulatorDeviationError()
    End Sub

    Protected Sub SetToolTips()
        ' Tooltip text built from FreqMin, so SetFreqLimits must run first for it to show the
        ' current minimum.
        Dim tool As String = "Freq range: " + FormatFrequencyString(FreqMin) + " -  Carrier/6" + vbCrLf
        tool = tool + "Carrier Max Freq: VCO Frequency/16"
        ModulatorToolTip = tool
    End Sub

    Protected Overrides Sub UpdateFreq()
        ' The base refreshes Freq first; the output and modulator frequencies are then recomputed
        ' from it.
        MyBase.UpdateFreq()
        CalcOutputFrequency()
    End Sub

#Region "Bitfield events"
    Private Sub PowerDownBitfield(reg As DortaTor.Memory.Register)
        Dim pd As UShort = CUShort(channelRef.pd_reg.BitField.Data)
        ' ForceUpdate bypasses the equality check so a full refresh reprocesses unchanged values;
        ' this pattern repeats in each handler below.
        If Not (PowerDownBitfieldValue = pd) Or ForceUpdate Then
            PowerDownBitfieldValue = pd
            ' The channel is enabled only while its power-down bit field is zero.
            Enabled = (pd = 0)
            NotifyPropertyChanged("Enabled")
        End If
    End Sub
    Private Sub DriverPowerDownBitfield(reg As DortaTor.Memory.Register)
        Dim pd As UShort = CUShort(divRef.dist_ctrl_drv_a_pd.BitField.Data)
        If Not (DriverPowerDownBitfieldValue = pd) Or ForceUpdate Then
            DriverPowerDownBitfieldValue = pd
            NotifyPropertyChanged("DriverEnable")
            RaiseEvent DriverEnableUpdated(DriverEnable)
            ' Modulator enable state depends on the driver, so it is recomputed after each driver
            ' change.
            CalcModulatorEnable()
        End If
    End Sub
    Private Sub IntegerDivideBitfield(reg As DortaTor.Memory.Register)
        Dim int_div As UInteger = CUInt(divRef.divide.BitField.Data)
        If Not (IntegerDivideBitfieldValue = int_div) Or ForceUpdate Then
            IntegerDivideBitfieldValue = int_div
            ' CalcDivide refreshes the divide, the total divide and the frequencies before the
            ' error checks read the new integer divide.
            CalcDivide()
            CalcModulatorError()
        End If
    End Sub
    Private Sub HalfDivideBitfield(reg As DortaTor.Memory.Register)
        Dim half_div As UShort = CUShort(divRef.half_divide.BitField.Data)
        If Not (HalfDivideBitfieldValue = half_div) Or ForceUpdate Then
            HalfDivideBitfieldValue = half_div
            ' Only the divide and frequencies change here; neither error check reads the half
            ' divide.
            CalcDivide()
        End If
    End Sub

    Private Sub ModulatorEnableBitfield(reg As DortaTor.Memory.Register)
        Dim en As UShort = CUShort(modEn.BitField.Data)
        If Not (ModulatorEnableBitfieldValue = en) Or ForceUpdate Then
            ModulatorEnableBitfieldValue = en
            CalcModulatorEnable()
        End If
    End Sub
    Private Sub ModulatorCountBitfield(reg As DortaTor.Memory.Register)
        Dim count As UInteger = CUInt(modCount.BitField.Data)
        If Not (ModulatorCountBitfieldValue = count) Or ForceUpdate Then
            ModulatorCountBitfieldValue = count
            ' The count is stored before the error check and the frequency calculation, since both
            ' read ModulatorCountValue.
            ModulatorCountValue = count
            CalcModulatorCountError()
            _countStr = FormatEmbeddedDivide(count)
            CalcModulatorFrequency()
            NotifyPropertyChanged("ModulatorCount")
            RaiseEvent ModulatorCountUpdated(count)
        End If
    End Sub
    Private Sub ModulatorDeviationBitfield(reg As DortaTor.Memory.Register)
        Dim dev As UInteger = CUInt(genRef.mod_step.BitField.Data)
        If Not (ModulatorDeviationBitfieldValue = dev) Or ForceUpdate Then
            ' The step is kept narrowed to UShort, and the deviation check compares it with the
            ' integer divide.
            ModulatorDeviationBitfieldValue = CUShort(dev)
            CalcModulatorDeviationError()
        End If
    End Sub
#End Region

End Class
