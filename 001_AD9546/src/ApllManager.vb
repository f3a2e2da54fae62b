' Presents one channel's APLL register fields as bindable properties and events. The constructor
' stores the channel, its apll block and the chip, then maps five bitfields to handler methods.
' Each handler compares the field's data with a cached copy and, when it differs or ForceUpdate is
' set, refreshes the cache and raises notifications and events. The feedback divider flows both
' ways: UpdateDivideValue turns a displayed divide into a raw field value, and
' FeedbackDivideBitfield adds the display offset back. CalcVcoFrequency multiplies the input
' frequency by that divide whenever either one changes.
Imports DortaTor.Memory
Imports DortaTor.Memory.BitFields
Imports Microsoft.Practices.Prism.Interactivity.InteractionRequest
Imports System.Windows
Public Class ApllManager
    Inherits BaseManager

#Region "Private Variables"
#End Region

#Region "Public Variables"
    ''' <summary>
    ''' The channel whose registers this manager watches; apiRef is its apll block, cached so the
    ''' divider field is reached directly.
    ''' </summary>
    Protected channelRef As channelContainer
    Private apiRef As channel_apllContainer
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The three references must be assigned before ConfigureEventDictionary runs, since every
    ''' entry it adds reads channelRef, apiRef or chipRef; the dictionary is filled before
    ''' InitializeEvents is called.
    ''' </summary>
    Public Sub New(ByRef chRef As channelContainer, ByRef chip As Container)
        channelRef = chRef
        apiRef = channelRef.apll
        chipRef = chip
        Call ConfigureEventDictionary()
        Call SetBitfieldLimits()
        Call SetFreqLimits()
        Call InitializeEvents()

    End Sub

#Region "Property Variables"


#End Region

#End Region

#Region "Methods"


#Region "Setup Methods"
    ''' <summary>
    ''' Each entry pairs a bitfield container with the handler that reads that field's data; the
    ''' chip-wide calibrate field is included, so every channel's manager reacts to it as well.
    ''' </summary>
    Protected Overrides Sub ConfigureEventDictionary()
        MyBase.ConfigureEventDictionary()
        EventConnections.Add(channelRef.pd_reg, AddressOf PowerDownBitfield)
        EventConnections.Add(apiRef.fbdiv_ratio, AddressOf FeedbackDivideBitfield)
        EventConnections.Add(channelRef.status.apll_ld, AddressOf LockedBitfield)
        EventConnections.Add(channelRef.calibrate_reg, AddressOf CalibrateBitfield)
        EventConnections.Add(chipRef.all_calibrate_reg, AddressOf CalibrateAllBitfield)
    End Sub

#End Region

#Region "Feedback Divide"

    ''' <summary>
    ''' Converts a user-facing divide into the raw field value and writes it as hex text; it is the
    ''' inverse of the offset step in FeedbackDivideBitfield.
    ''' </summary>
    Public Sub UpdateDivideValue(ByVal divide As Double, ByVal ref As BitFieldContainer)
        Dim divideValue As UInt64

        Dim uiSetting = CType(ref.BitField.UISettings, RangeUISettings)
        ' Assigning a Double to UInt64 rounds to the nearest whole number, with halves going to
        ' the even value, so 12.5 becomes 12.
        divideValue = divide
        divideValue = Math.Max(divideValue, uiSetting.DisplayMinimum)
        divideValue = Math.Min(divideValue, uiSetting.DisplayMaximum)
        ' Worked example with DisplayOffset 1: a divide of 12 within range becomes 11 and is
        ' written as "B"; reading it back gives 11 + 1 = 12.
        divideValue = divideValue - uiSetting.DisplayOffset

        ref.SetBitFieldValue(Hex(divideValue))
    End Sub
    ''' <summary>
    ''' Used by the MDivide setter; the returned value is compared with FeedbackDivide before
    ''' anything is written.
    ''' </summary>
    Protected Function ExtractDivideValue(ByVal user_in As String) As Double
        Dim output As Double = FeedbackDivide
        Try
            ' Leading and trailing '/' are stripped so "/12" parses. The sign is dropped. Text
            ' that won't parse, or Nothing, leaves the current divide, so nothing is written.
            output = Math.Abs(Convert.ToDecimal(user_in.Trim("/"c)))
        Catch ex As FormatException
        Catch ex As NullReferenceException
        End Try

        Return output
    End Function

#End Region

#Region "APLL"


    Protected Sub SetBitfieldLimits()
    End Sub

#End Region

#Region "VCO Frequency and PFD"

    Public Sub SetFreqLimits()
        FreqMin = 1 * Hz_to_MHz
        FreqMax = 500 * MHz_to_Hz * Hz_to_MHz
    End Sub

    ''' <summary>
    ''' The PFD frequency is taken straight from Freq with no divider between them.
    ''' </summary>
    Protected Sub CalcVcoFrequency()
        PfdFrequency = Freq
        ' With Freq 2 and a divide of 50, VcoFrequency becomes 100 in the same unit as Freq.
        VcoFrequency = PfdFrequency * FeedbackDivide

        PfdFrequencyDisplay = FormatFrequencyString(PfdFrequency)
        VcoFrequencyDisplay = FormatFrequencyString(VcoFrequency)

        ' Listeners get the new VCO value before the display strings are announced; VcoFrequency
        ' itself raises no property notification.
        RaiseEvent VcoFrequencyChanged(VcoFrequency)

        NotifyPropertyChanged("PfdFrequencyDisplay")
        NotifyPropertyChanged("VcoFrequencyDisplay")

    End Sub
    'Raises event letting all listeners know the frequency has been changed
    'Then recalculates VCO and PFD frequencies
    Protected Overrides Sub UpdateFreq()
        ' CalcVcoFrequency reads Freq, so the base update runs first.
        MyBase.UpdateFreq()
        Call CalcVcoFrequency()
    End Sub

#End Region

#Region "Event Handlers - Bitfields"

    Private Sub PowerDownBitfield(ByVal reg As Register)
        Dim power As UInt16 = channelRef.pd_reg.BitField.Data
        ' Or evaluates both sides; ForceUpdate lets a refresh go through even when the cached
        ' value already matches.
        If Not (Me.PowerDownBitfieldValue = power) Or Me.ForceUpdate Then
            Me.PowerDownBitfieldValue = power
            ' Enabled is true only when the power-down field is zero; any nonzero value disables.
            Enabled = (power = 0)
            NotifyPropertyChanged("Enabled")
        End If
    End Sub
    Private Sub FeedbackDivideBitfield(ByVal reg As Register)
        Dim divide As UInt16 = apiRef.fbdiv_ratio.BitField.Data
        If Not (Me.FeedbackDivideBitfieldValue = divide) Or Me.ForceUpdate Then
            Me.FeedbackDivideBitfieldValue = divide
            ' The raw field stores the divide minus DisplayOffset, so the offset is added back
            ' here to get the shown divide.
            Dim displayDivide As Double = divide + CType(apiRef.fbdiv_ratio.BitField.UISettings, RangeUISettings).DisplayOffset
            FeedbackDivide = displayDivide
            ' The backing field is set directly so the MDivide setter does not run and write the
            ' value back to the register.
            _mStr = FormatDivideDisplay(displayDivide)
            NotifyPropertyChanged("MDivide")
            RaiseEvent FeedbackDivideUpdated(displayDivide)
            Call CalcVcoFrequency()
        End If

    End Sub
    Private Sub LockedBitfield(ByVal reg As Register)
        Dim locked As UInt16 = channelRef.status.apll_ld.BitField.Data
        If Not (Me.LockedBitfieldValue = locked) Or Me.ForceUpdate Then
            Me.LockedBitfieldValue = locked
            Me.NotifyPropertyChanged("Locked")
            ' Locked exposes the raw field value, while this event reduces it to a flag: any
            ' nonzero value means locked.
            RaiseEvent LockedUpdated(locked <> 0)
        End If

    End Sub
    Private Sub CalibrateBitfield(ByVal reg As Register)
        Dim calibrate As UInt16 = channelRef.calibrate_reg.BitField.Data
        If Not (Me.CalibrateBitfieldValue = calibrate) Or Me.ForceUpdate Then
            Me.CalibrateBitfieldValue = calibrate
            Me.NotifyPropertyChanged("Calibrate")
            RaiseEvent CalibrateUpdated(calibrate)
        End If

    End Sub

    ''' <summary>
    ''' Kept in its own cache and raises no "Calibrate" notification, so the Calibrate property
    ''' still reports the channel's own field, but CalibrateUpdated listeners see both sources.
    ''' </summary>
    Private Sub CalibrateAllBitfield(ByVal reg As Register)
        Dim calibrate As UInt16 = chipRef.all_calibrate_reg.BitField.Data
        If Not (Me.CalibrateAllBitfieldValue = calibrate) Or Me.ForceUpdate Then
            Me.CalibrateAllBitfieldValue = calibrate
            RaiseEvent CalibrateUpdated(calibrate)
        End If

    End Sub

#End Region
#Region "Events"
    Public Event FeedbackDivideUpdated(ByVal value As Double)
    Dim _FeedbackDivide As Double = 0.0
    Public Property FeedbackDivide() As Double

        Get
            Return _FeedbackDivide
        End Get
        Set(ByVal value As Double)
            _FeedbackDivide = value
        End Set
    End Property
    ''' <summary>
    ''' The text shown for the divide; it is only replaced in FeedbackDivideBitfield, never by the
    ''' MDivide setter.
    ''' </summary>
    Dim _mStr As String = "/0"
    Public Property MDivide As String

        Get
            Return _mStr
        End Get
        Set(ByVal value As String)
            ' Unparseable input returns the current FeedbackDivide, which fails the comparison
            ' below, so nothing is written.
            Dim divide_value As Double = ExtractDivideValue(value)
            If divide_value <> FeedbackDivide Then
                UpdateDivideValue(divide_value, Me.apiRef.fbdiv_ratio)
            End If
        End Set
    End Property

    Public Event LockedUpdated(ByVal state As Boolean)
    Public ReadOnly Property Locked() As UInt16
        Get
            Return Me.LockedBitfieldValue
        End Get
    End Property

    Public Event CalibrateUpdated(ByVal value As UInt16)
    Public Property Calibrate() As UInt16
        Get
            Return Me.CalibrateBitfieldValue
        End Get
        Set(ByVal value As UInt16)
            ' The comparison is against the cached field value, so writing the same calibrate
            ' value again does nothing.
            If value <> Me.Calibrate Then
                Me.channelRef.calibrate_reg.SetBitFieldValue(Hex(value))
            End If

        End Set
    End Property
    Dim _VcoFrequency As Double = 0.0
    Public Event VcoFrequencyChanged(ByVal freq As Double)

    Dim _VcoFrequencyDisplay As String = "0"
    Public Property VcoFrequency As Double

        Get
            Return _VcoFrequency
        End Get
        Set(ByVal value As Double)
            _VcoFrequency = value
        End Set
    End Property
    Dim _PfdFrequency As Double = 0.0
    Public Property VcoFrequencyDisplay As String

        Get
            Return _VcoFrequencyDisplay
        End Get
        Set(ByVal value As String)
            _VcoFrequencyDisplay = value
        End Set
    End Property

    ''' <summary>
    ''' Display strings keep these defaults until CalcVcoFrequency first runs.
    ''' </summary>
    Dim _PfdFrequencyDisplay As String = "0 Hz"
    Public Property PfdFrequency As Double

        Get
            Return _PfdFrequency
        End Get
        Set(ByVal value As Double)
            _PfdFrequency = value
        End Set
    End Property
    Public Property PfdFrequencyDisplay As String
        Get
            Return _PfdFrequencyDisplay
        End Get
        Set(ByVal value As String)
            _PfdFrequencyDisplay = value
        End Set
    End Property
#End Region

#Region "Bitfield Values"

    ''' <summary>
    ''' These caches hold the last data seen by each bitfield handler and are what stops repeated
    ''' register events from re-raising notifications.
    ''' </summary>
    Dim _PowerDownBitfieldValue As UInt16 = 0

    Public Property PowerDownBitfieldValue As UInt16
        Get
            Return _PowerDownBitfieldValue
        End Get
        Set(ByVal value As UInt16)
            _PowerDownBitfieldValue = value
        End Set
    End Property
    Dim _FeedbackDivideBitfieldValue As UInt16 = 0

    Public Property FeedbackDivideBitfieldValue As UInt16
        Get
            Return _FeedbackDivideBitfieldValue
        End Get
        Set(ByVal value As UInt16)
            _FeedbackDivideBitfieldValue = value
        End Set
    End Property
    Dim _LockedBitfieldValue As UInt16 = 0

    Public Property LockedBitfieldValue As UInt16
        Get
            Return _LockedBitfieldValue
        End Get
        Set(ByVal value As UInt16)
            _LockedBitfieldValue = value
        End Set
    End Property
    Dim _CalibrateBitfieldValue As UInt16 = 0

    Public Property CalibrateBitfieldValue As UInt16
        Get
            Return _CalibrateBitfieldValue
        End Get
        Set(ByVal value As UInt16)
            _CalibrateBitfieldValue = value
        End Set
    End Property
    Dim _CalibrateAllBitfieldValue As UInt16 = 0

    Public Property CalibrateAllBitfieldValue As UInt16
        Get
            Return _CalibrateAllBitfieldValue
        End Get
        Set(ByVal value As UInt16)
            _CalibrateAllBitfieldValue = value
        End Set
    End Property
#End Region

#End Region


End Class
