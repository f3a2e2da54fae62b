' Models a demodulator input whose frequency is the carrier frequency divided by an integer Ratio.
' Register changes, user input and carrier changes all lead to CalcRatio, which chooses Ratio.
' UpdateFreq then sets Freq to CarrierFreq / Ratio and reruns the carrier range check. That check
' compares the carrier against one of four band/balance ranges and reports the result through
' ErrorState. Limits are read from MainWindow.FreqLimits in SetFreqLimits, which must run before
' SetBitfieldLimits because RatioMax is derived from those limits.
Imports DortaTor.Memory
Imports DortaTor.Memory.Wpf.WpfRegister
Imports System.Math

Public Class DemodulatorManager
    Inherits BaseManager

    ''' <summary>
    ''' The band-select field is read through a separate container from the one holding the enable
    ''' and sync-edge fields.
    ''' </summary>
    Private bandRef As refs_demodContainer
    Private apiRef As refs_demodContainer
    Private _carrierFreq As Double = 0
    Private _ratio As UInt32 = 1
    Private _SyncEdge As UInt16 = 0
    Private _Balanced As Boolean = 0
    Private _FcarrierBand0Bal As Double() = {0, 1}
    Private _FcarrierBand0Unbal As Double() = {0, 1}
    Private _FcarrierBand1Bal As Double() = {0, 1}
    Private _FcarrierBand1Unbal As Double() = {0, 1}
    Private _Fin As Double() = {0, 1}

    Public Event ErrorStateChanged(ByVal state As Boolean)
    Private _ErrorState As Boolean = 0

    ''' <summary>
    ''' Starts at 1, so a first enable read of 1 is treated as unchanged unless ForceUpdate is set.
    ''' </summary>
    Private _EnableBitfieldValue As UInt16 = 1
    Private _BandBitfieldValue As UInt16 = 0
    Private _SyncEdgeBitfieldValue As UInt16 = 0
    Private _ratioMax As Double = 0 'Max possible ratio holder
    Private _ratioMin As Double = 0 'Min possible ratio holder

    ''' <summary>
    ''' The order matters: handlers are registered before InitializeEvents, and frequency limits are
    ''' loaded before the ratio bounds are derived from them.
    ''' </summary>
    Public Sub New(ByRef demodRef As refs_demodContainer, ByRef demodBandRef As refs_demodContainer)
        Name = "Demodulator"
        apiRef = demodRef
        bandRef = demodBandRef
        ConfigureEventDictionary()
        SetFreqLimits()
        SetBitfieldLimits()
        InitializeEvents()
    End Sub

    Protected Overrides Sub ConfigureEventDictionary()
        MyBase.ConfigureEventDictionary()
        ' Each register is mapped to its handler. Enable changes go to EnableBitfield, which also
        ' checks the sync-edge field, and band changes go to BandBitfield.
        EventConnections.Add(apiRef.enable, AddressOf EnableBitfield)
        EventConnections.Add(bandRef.demod_bandsel, AddressOf BandBitfield)
    End Sub

    Protected Sub SetBitfieldLimits()
        Dim ratioList As New List(Of Double) From {FcarrierBand0Bal(1), FcarrierBand0Unbal(1), FcarrierBand1Bal(1), FcarrierBand1Unbal(1)}
        RatioMin = 6
        ' RatioMax is the largest band upper limit divided by the minimum output frequency. For
        ' example, a 100 MHz top carrier with a 1 kHz minimum gives 100000.
        RatioMax = ratioList.Max / FreqMin
    End Sub

    Public Sub SetFreqLimits()
        Dim limits = MainWindow.FreqLimits
        FreqMin = limits.min.dpll.dpd
        FreqMax = limits.max.dpll.dpd
        FcarrierBand0Bal = {limits.min.inputs.demod.band0.balance, limits.max.inputs.demod.band0.balance}
        FcarrierBand0Unbal = {limits.min.inputs.demod.band0.unbalance, limits.max.inputs.demod.band0.unbalance}
        FcarrierBand1Bal = {limits.min.inputs.demod.band1.balance, limits.max.inputs.demod.band1.balance}
        FcarrierBand1Unbal = {limits.min.inputs.demod.band1.unbalance, limits.max.inputs.demod.band1.unbalance}
        SetToolTips()
    End Sub

    ''' <summary>
    ''' The result is rounded to the nearest integer and clamped to [RatioMin, RatioMax]. A zero
    ''' request, or one at or above the carrier, falls back to RatioMin.
    ''' </summary>
    Protected Overridable Sub CalcRatio(ByVal freq As Double)

        Dim newRat As Double = Ratio

        If freq = 0 Or freq >= CarrierFreq Then
            newRat = RatioMin
        Else
            ' Example: a 10 MHz carrier with a 1.2 MHz request gives Round(8.33) = 8, which lies
            ' within the bounds, so Freq later becomes 1.25 MHz.
            newRat = Max(Min(Math.Round(CarrierFreq / freq), RatioMax), RatioMin)
        End If

        ' The Double is narrowed to the UInt32 Ratio property, which only stores a changed value.
        Ratio = newRat

    End Sub

    Protected Overridable Sub SetEnable(ByVal state As Boolean)
        ' Writes "0" or "1" to the enable field. Enabled itself is not changed here; it changes in
        ' EnableBitfield when the field reports a new value.
        apiRef.enable.SetBitFieldValue(Hex(Convert.ToUInt16(state)))
    End Sub

    Public Sub ToggleEnable()
        SetEnable(Not Enabled)
    End Sub

    ''' <summary>
    ''' Band select 0 chooses a band 0 range and any other value chooses band 1. Balanced then picks
    ''' the balanced or unbalanced range. The negation of CheckLimit becomes ErrorState.
    ''' </summary>
    Public Sub CalcCarrierError()

        Dim check As Boolean
        If BandBitfieldValue = 0 Then
            If Balanced Then
                check = CheckLimit(CarrierFreq, FcarrierBand0Bal)
            Else
                check = CheckLimit(CarrierFreq, FcarrierBand0Unbal)
            End If
        Else
            If Balanced Then
                check = CheckLimit(CarrierFreq, FcarrierBand1Bal)
            Else
                check = CheckLimit(CarrierFreq, FcarrierBand1Unbal)
            End If
        End If
        ErrorState = Not check

    End Sub

    Public Sub CalcError()
        CalcCarrierError()
    End Sub

    Protected Sub SetToolTips()
        Dim toolTip As String = ""
        ' The upper bound shown matches RatioMin: the output can be at most a sixth of the
        ' carrier, and no more than FreqMax.
        toolTip = "Freq range: " & FormatFrequencyString(FreqMin) & " - Min(Carrier/6, " & FormatFrequencyString(FreqMax) & ")" & vbCrLf
        toolTip &= "Carrier Frequency range:" & vbCrLf
        toolTip &= " Band 0 balanced: " & FormatFrequencyString(FcarrierBand0Bal(0)) & " - " & FormatFrequencyString(FcarrierBand0Bal(1)) & vbCrLf
        toolTip &= " Band 0 unbalanced: " & FormatFrequencyString(FcarrierBand0Unbal(0)) & " - " & FormatFrequencyString(FcarrierBand0Unbal(1)) & vbCrLf
        toolTip &= " Band 1 balanced: " & FormatFrequencyString(FcarrierBand1Bal(0)) & " - " & FormatFrequencyString(FcarrierBand1Bal(1)) & vbCrLf
        toolTip &= " Band 1 unbalanced: " & FormatFrequencyString(FcarrierBand1Unbal(0)) & " - " & FormatFrequencyString(FcarrierBand1Unbal(1))
        InputToolTip = toolTip
    End Sub

    Protected Overrides Sub UpdateFreq()
        ' Ratio is never below 1 here: it starts at 1, and CalcRatio sets it to at least RatioMin.
        Freq = CarrierFreq / Ratio
        CalcError()
    End Sub

    Protected Overrides Sub UserInputFrequencyUpdated()
        ' The ratio is computed from the requested frequency before the base class handles the
        ' input.
        CalcRatio(UserFreq)
        MyBase.UserInputFrequencyUpdated()
    End Sub

    Protected Overrides Sub EnableUpdated()
        MyBase.EnableUpdated()
        If Enabled Then
            ' On enable, the ratio is recomputed from the current Freq so it fits the present
            ' carrier.
            CalcRatio(Freq)
        End If
    End Sub

#Region "API Interface"
    Private Sub EnableBitfield(reg As Register)

        'Check if both ENABLE bitfield is new compared to previous
        Dim bfVal As UInt16 = apiRef.enable.BitField.Data
        ' ForceUpdate lets a refresh push the current field value through even when it matches the
        ' cached one.
        If EnableBitfieldValue <> bfVal Or ForceUpdate Then
            EnableBitfieldValue = bfVal
            Enabled = CBool(bfVal)
            EnableUpdated()
        End If

        ' The sync-edge field is checked on every enable-register event. A zero value is not
        ' cached; it triggers a write through SyncEdge instead.
        bfVal = apiRef.syncedge.BitField.Data
        If SyncEdgeBitfieldValue <> bfVal Or ForceUpdate Then
            If bfVal = 0 Then
                'If disabling sync'ing then set back to default value
                SyncEdge = 1
            Else
                SyncEdgeBitfieldValue = bfVal
            End If
        End If
    End Sub

    Private Sub BandBitfield(reg As Register)
        Dim bfVal As UInt16 = bandRef.demod_bandsel.BitField.Data
        ' Only the band range changes here, so only the carrier check is rerun, not the ratio.
        If (BandBitfieldValue <> bfVal Or ForceUpdate) Then
            BandBitfieldValue = bfVal
            CalcCarrierError()
        End If
    End Sub

    Public Property CarrierFreq As Double
        Get
            Return _carrierFreq
        End Get
        Set(value As Double)
            If value <> _carrierFreq Then
                _carrierFreq = value
                ' While disabled, only the value is stored. Ratio and Freq are recalculated when
                ' the demodulator is next enabled.
                If Enabled Then
                    ' The ratio is re-derived from the current Freq, and Freq is then snapped to
                    ' CarrierFreq / Ratio. The output therefore stays an exact integer division of
                    ' the new carrier.
                    CalcRatio(Freq)
                    UpdateFreq()
                End If
            End If
        End Set
    End Property

    Public Property Ratio As UInt32
        Get
            Return _ratio
        End Get
        Set(value As UInt32)
            If value <> _ratio Then
                _ratio = value
            End If
        End Set
    End Property

    Public Property SyncEdge As UInt16
        Get
            Return _SyncEdge
        End Get
        Set(value As UInt16)
            If value <> SyncEdge Then
                apiRef.syncedge.SetBitFieldValue(Hex(value))
            End If
        End Set
    End Property
    Public Property Balanced As Boolean
        Get
            Return _Balanced
        End Get
        Set(value As Boolean)
            ' Switching between balanced and unbalanced selects a different carrier range, so the
            ' error check is rerun.
            If value <> Balanced Then
                _Balanced = value
                CalcCarrierError()
            End If
        End Set
    End Property
    Public Property FcarrierBand0Bal As Double()
        Get
            Return _FcarrierBand0Bal
        End Get
        Set(value As Double())
            _FcarrierBand0Bal = value
        End Set
    End Property
    Public Property FcarrierBand0Unbal As Double()
        Get
            Return _FcarrierBand0Unbal
        End Get
        Set(value As Double())
            _FcarrierBand0Unbal = value
        End Set
    End Property
    Public Property FcarrierBand1Bal As Double()
        Get
            Return _FcarrierBand1Bal
        End Get
        Set(value As Double())
            _FcarrierBand1Bal = value
        End Set
    End Property
    Public Property FcarrierBand1Unbal As Double()
        Get
            Return _FcarrierBand1Unbal
        End Get
        Set(value As Double())
            _FcarrierBand1Unbal = value
        End Set
    End Property
    Public Property Fin As Double()
        Get
            Return _Fin
        End Get
        Set(value As Double())
            _Fin = value
        End Set
    End Property
    Public Property ErrorState As Boolean
        Get
            Return _ErrorState
        End Get
        Set(value As Boolean)
            ' Listeners are notified only on an actual change, through both the binding and the
            ' ErrorStateChanged event.
            If value <> ErrorState Then
                _ErrorState = value
                NotifyPropertyChanged("ErrorState")
                RaiseEvent ErrorStateChanged(value)
            End If
        End Set
    End Property
    Public Property EnableBitfieldValue As UInt16
        Get
            Return _EnableBitfieldValue
        End Get
        Set(value As UInt16)
            _EnableBitfieldValue = value
        End Set
    End Property
    Public Property BandBitfieldValue As UInt16
        Get
            Return _BandBitfieldValue
        End Get
        Set(value As UInt16)
            _BandBitfieldValue = value
        End Set
    End Property
    Public Property SyncEdgeBitfieldValue As UInt16
        Get
            Return _SyncEdgeBitfieldValue
        End Get
        Set(value As UInt16)
            _SyncEdgeBitfieldValue = value
        End Set
    End Property

    Protected Property RatioMax As Double
        Get
            Return _ratioMax
        End Get
        Set(value As Double)
            _ratioMax = value
        End Set
    End Property

    Protected Property RatioMin As Double
        Get
            Return _ratioMin
        End Get
        Set(value As Double)
            _ratioMin = value
        End Set
    End Property

#End Region

End Class
