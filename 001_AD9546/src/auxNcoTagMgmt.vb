' Converts between a user frequency and the two register fields, center and offset, that together
' form the aux NCO carrier, and derives a tag frequency from that carrier divided by a ratio. A
' register change flows through CenterBitfield or OffsetBitfield into CarrierBitfieldsUpdate,
' which sets Freq and passes it to the tag as CarrierFreq. A user edit flows through
' UserInputFrequencyUpdated into new Center and Offset values. SetCarrierBitfields writes only the
' fields that differ, and their register events then come back through the same path. The tag
' keeps its own ratio register in step the same way.
Imports DortaTor.Memory
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports DortaTor.Memory.BitFields

Public Class AuxNcoManager
    Inherits BaseManager

    Dim apiRef As aux_ncoContainer

    Public Sub New(ByRef auxNcoRef As aux_ncoContainer)
        Name = "AuxNCOs"
        apiRef = auxNcoRef

        ' With no external tagging, no tag manager is created and HasTag stays False, so
        ' CarrierBitfieldsUpdate never touches Tag.
        If HasExtTagging Then
            Tag = New AuxNcoTagManager(apiRef)
            Children.Add(Tag)
        Else
            HasTag = False
        End If

        ConfigureEventDictionary()
        SetBitfieldLimits()
        SetFreqLimits()
        InitializeEvents()
    End Sub

    Protected Overrides Sub ConfigureEventDictionary()
        MyBase.ConfigureEventDictionary()

        EventConnections.Add(apiRef.freq_center, AddressOf CenterBitfield)
        EventConnections.Add(apiRef.freq_offset, AddressOf OffsetBitfield)
    End Sub

    Public Overrides Sub JsonSave(ByRef writer As JsonWriter)
        writer.WriteStartObject()
        writer.WritePropertyName("Freq")
        writer.WriteValue(FreqStr)

        For Each child In Children
            writer.WritePropertyName(child.Name)
            child.JsonSave(writer)
        Next

        writer.WriteEndObject()
    End Sub

    Public Overrides Sub JsonLoad(json As JObject)

        ' Center and Offset are seeded from the registers before the frequency is applied, so the
        ' new Center is computed against the offset already in the chip.
        Dim centerBf As UInt64 = apiRef.freq_center.BitField.Data
        Dim offsetBf As UInt64 = apiRef.freq_offset.BitField.Data

        _center = centerBf
        _offset = offsetBf

        For Each jprop In json
            If jprop.Key = "Freq" Then
                UserFreq = Convert.ToDouble(jprop.Value)
            Else
                For Each child In Children
                    If jprop.Key = child.Name Then
                        child.JsonLoad(jprop.Value)
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub

    Public Property HasTag As Boolean = True
    Public Tag As AuxNcoTagManager

    Protected Sub SetBitfieldLimits()

    End Sub

    Public Sub SetFreqLimits()
        ' Limits run from 1 Hz to 65536 Hz, stored in MHz.
        FreqMin = 1.0 * Hz_to_MHz
        FreqMax = 65536.0 * Hz_to_MHz
    End Sub

    Protected Sub CarrierBitfieldsUpdate()
        ' Carrier = Center + Offset·2^16, and Freq = Carrier·2^-40 before conversion to MHz.
        ' Example: Center = 2^40 and Offset = 0 give 1 Hz.
        Carrier = Center + (Offset * 65536.0)
        ' A zero carrier means disabled.
        Enabled = Not (Carrier = 0)
        Freq = Carrier * 9.094947017729282E-13 * Hz_to_MHz
        If HasTag = True Then
            Tag.CarrierFreq = Freq
        End If
    End Sub

    Protected Sub SetCarrierBitfields()
        Dim centerBf As UInt64 = apiRef.freq_center.BitField.Data
        Dim offsetBf As UInt64 = apiRef.freq_offset.BitField.Data
        If Not (Center = centerBf) Then
            apiRef.freq_center.SetBitFieldValue(Hex(Center))
        End If

        If Not (Offset = offsetBf) Then
            apiRef.freq_offset.SetBitFieldValue(Hex(Offset))
        End If
    End Sub

    Protected Overrides Sub UserInputFrequencyUpdated()
        ' Zero clears both fields; a nonzero frequency outside [FreqMin, FreqMax] leaves them as
        ' they are.
        If UserFreq = 0 Then
            Center = 0
            Offset = 0
        ElseIf UserFreq <= FreqMax And UserFreq >= FreqMin Then
            ' Scaled by 2^24 and rounded to an integer. At 1 Hz this gives 16777216.
            Dim tempfreq As UInt64 = UserFreq * MHz_to_Hz * 16777216.0
            ' Center = (f·2^24 − Offset)·2^16, so Center + Offset·2^16 = f·2^40 and the current
            ' offset is preserved. If the scaled value does not exceed Offset, the value moves
            ' into Offset with Center 0, which gives the same carrier.
            If tempfreq > Offset Then
                tempfreq = tempfreq - Offset
                tempfreq = tempfreq * 65536.0
                Center = tempfreq
            Else
                Offset = tempfreq
                Center = 0
            End If
        End If
        SetCarrierBitfields()
    End Sub

    Private Sub CenterBitfield(reg As Register)
        Dim bf As UInt64 = apiRef.freq_center.BitField.Data
        ' ForceUpdate reprocesses even an unchanged register value.
        If Not (CenterBitfieldValue = bf) Or ForceUpdate Then
            CenterBitfieldValue = bf
            Center = bf
            CarrierBitfieldsUpdate()
        End If
    End Sub

    Private Sub OffsetBitfield(reg As Register)
        Dim bf As UInt64 = apiRef.freq_offset.BitField.Data
        If Not (OffsetBitfieldValue = bf) Or ForceUpdate Then
            OffsetBitfieldValue = bf
            Offset = bf
            CarrierBitfieldsUpdate()
        End If
    End Sub


    Public Property Center As UInt64 = 0
    Public Property Offset As UInt64 = 0
    Public Property Carrier As UInt64 = 0
    Public Property CenterBitfieldValue As UInt64 = 0
    Public Property OffsetBitfieldValue As UInt64 = 0
End Class

Public Class AuxNcoTagManager
    Inherits BaseManager

    Dim apiRef As aux_ncoContainer

    Public Sub New(ByRef auxNcoRef As aux_ncoContainer)
        Name = "Tag"
        apiRef = auxNcoRef

        ConfigureEventDictionary()
        SetBitfieldLimits()
        SetFreqLimits()
        InitializeEvents()
    End Sub

    Protected Overrides Sub ConfigureEventDictionary()
        MyBase.ConfigureEventDictionary()

        EventConnections.Add(apiRef.tag_ratio, AddressOf RatioBitfield)
    End Sub

    Protected Sub SetBitfieldLimits()
        Dim ui As RangeUISettings = apiRef.tag_ratio.BitField.UISettings
        RatioMin = ui.DisplayMinimum
        RatioMax = ui.DisplayMaximum
        RatioOffset = ui.DisplayOffset
    End Sub

    Public Sub SetFreqLimits()
        FreqMin = 1.0 * Hz_to_MHz
        ' The tag's upper limit is half the NCO's, 32768 Hz.
        FreqMax = 65536.0 * Hz_to_MHz / 2
    End Sub

    Private _carrierFreq As Double = 0
    Public Property CarrierFreq As Double
        Get
            Return _carrierFreq
        End Get
        Set(value As Double)
            ' With the tag enabled, a new carrier keeps the requested tag frequency by choosing a
            ' new ratio; otherwise the current ratio is kept and the frequency is recomputed.
            If value <> _carrierFreq Then
                _carrierFreq = value
                If Enabled Then
                    CalcRatio(Freq)
                Else
                    UpdateFreq()
                End If
            End If
        End Set
    End Property

    Protected Overridable Sub CalcRatio(freq As Double)
        Dim calc As Double = Me.Ratio
        ' Zero, or a frequency at or above the carrier, forces RatioMin, which RatioUpdated treats
        ' as disabled.
        If freq = 0 Or freq >= CarrierFreq Then
            calc = RatioMin
        Else
            ' Example: carrier 1000 and freq 300 give Round(3.33) = 3, clamped to [RatioMin,
            ' RatioMax]. Math.Round rounds halves to even, so 2.5 gives 2.
            calc = Math.Max(Math.Min(Math.Round(CarrierFreq / freq), RatioMax), RatioMin)
        End If
        Ratio = calc
    End Sub

    Protected Overridable Sub RatioUpdated()
        Enabled = Not (Ratio = RatioMin)
    End Sub

    Protected Overridable Sub SetRatioBitfields()
        ' The register holds the ratio minus RatioOffset, and RatioBitfield adds it back. For
        ' example, with an offset of 1, a ratio of 5 is written as 4.
        apiRef.tag_ratio.SetBitFieldValue(Hex(Ratio - RatioOffset))
    End Sub

    Protected Overrides Sub UpdateFreq()
        Freq = CarrierFreq / Ratio
    End Sub

    Protected Overrides Sub UserInputFrequencyUpdated()
        CalcRatio(UserFreq)
        MyBase.UserInputFrequencyUpdated()
    End Sub

    Private Sub RatioBitfield(reg As Register)
        Dim bf As UInt64 = apiRef.tag_ratio.BitField.Data
        bf = bf + RatioOffset
        If Not (RatioBitfieldValue = bf) Or ForceUpdate Then
            RatioBitfieldValue = bf
            ' If this differs from the stored ratio, the setter writes it straight back to the
            ' register.
            Ratio = bf
            RatioUpdated()
            UpdateFreq()
        End If
    End Sub

    Private _ratio As UInt32 = 1
    Public Property Ratio As UInt32
        Get
            Return _ratio
        End Get
        Set(value As UInt32)
            ' An unchanged ratio only refreshes Freq. A new ratio is stored and written, and the
            ' register event then calls RatioUpdated and UpdateFreq.
            If value = _ratio Then
                UpdateFreq()
            Else
                _ratio = value
                SetRatioBitfields()
            End If
        End Set

    End Property

    Public Property RatioBitfieldValue As UInt32 = 0
    Protected Property RatioMax As Double = 0
    Protected Property RatioMin As Double = 0
    Protected Property RatioOffset As Double = 0

End Class
