' Mirrors one channel's DPLL bitfields into properties and events for the view, and writes user
' edits back as hex bitfield values. The constructor builds one DpllProfileManager per channel
' profile, adds each as a child, and fills EventConnections before calling InitializeEvents. Each
' callback reads its bitfield and compares it with a cached ...BitfieldValue property. Only on a
' change, or when ForceUpdate is set, does it update the cache, notify and raise an event. The
' tuning word sets TotalDivide, which with Freq sets NcoFrequency, while the status bits set
' OperatingState and ClosedLoop.
Imports System.ComponentModel
Imports AD9546.Components
Imports DortaTor.Memory
Imports DortaTor.Memory.BitFields

Public Class DpllManager : Inherits BaseManager

#Region " Data Members "
    ''' <summary>
    ''' Keys are one-hot active-profile values; bit n set means profile n, so 4 shows "Profile 2
    ''' Active". Any other value, including two bits at once, has no entry and ActiveProfileBitfield
    ''' shows an empty string.
    ''' </summary>
    Protected _ActiveProfileDisplayValues As Dictionary(Of UShort, String) = New Dictionary(Of UShort, String) From {
        {0, ""},
        {1, "Profile 0 Active"},
        {2, "Profile 1 Active"},
        {4, "Profile 2 Active"},
        {8, "Profile 3 Active"},
        {16, "Profile 4 Active"},
        {32, "Profile 5 Active"}
    }
    ''' <summary>
    ''' Maps the same one-hot values to 1-based positions in Profiles; 0 maps to 0, which matches no
    ''' profile, so none is marked active.
    ''' </summary>
    Protected _profileIndexes As Dictionary(Of UShort, UShort) = New Dictionary(Of UShort, UShort) From {
        {0, 0},
        {1, 1},
        {2, 2},
        {4, 3},
        {8, 4},
        {16, 5},
        {32, 6}
    }
    Protected channelRef As channelContainer
    Protected apiRef As channel_dpllContainer
    Public Profiles As New List(Of DpllProfileManager)
#End Region

    Public Sub New(ByRef chRef As channelContainer)
        channelRef = chRef
        apiRef = chRef.dpll
        ' Profiles and Children receive the same objects in the order of channelRef._profile, and
        ' ActiveProfileBitfield relies on that order.
        For Each prf As channel_profileContainer In channelRef._profile
            Profiles.Add(New DpllProfileManager(prf))
            Children.Add(Profiles.Last)
        Next
        ConfigureEventDictionary()
        InitializeEvents()
    End Sub

    Protected Overrides Sub ConfigureEventDictionary()
        MyBase.ConfigureEventDictionary()

        ' Each entry pairs a bitfield with the callback that refreshes its cache. Only dpll_pld,
        ' dpll_freerun and dpll_htw_status are registered among the status bits, and their
        ' callbacks also read related bits.
        EventConnections.Add(channelRef.pd_reg, AddressOf EnableBitfield)
        EventConnections.Add(apiRef.ftw, AddressOf FreerunTuningWordBitfield)
        EventConnections.Add(apiRef.inactive_profile_index, AddressOf InactiveProfileBitfield)
        EventConnections.Add(channelRef.status.dpll_pld, AddressOf LockedBitfields)
        EventConnections.Add(channelRef.status.dpll_freerun, AddressOf OperationsBitfields)
        EventConnections.Add(channelRef.status.dpll_htw_status, AddressOf StateBitfields)
        EventConnections.Add(channelRef.status.dpll_htw, AddressOf TuningWordHistoryBitfield)
        EventConnections.Add(apiRef.dpll0_active_profile, AddressOf ActiveProfileBitfield)
        EventConnections.Add(channelRef.distribution.fbdiv_sync_edge, AddressOf SyncEdgeBitfield)
    End Sub

#Region " Helper Functions "
    ''' <summary>
    ''' Rounds the value to a whole number, clamps it to the field's display range, then subtracts
    ''' the display offset to get the raw code. For example, 16.4 with range 1..1000 and offset 1
    ''' gives 16, then 15, written as "F".
    ''' </summary>
    Public Sub UpdateDivideValue(divide As Double, ref As BitFieldContainer)
        Dim divideMin As Double = CType(ref.BitField.UISettings, RangeUISettings).DisplayMinimum
        Dim divideMax As Double = CType(ref.BitField.UISettings, RangeUISettings).DisplayMaximum
        Dim divideOffset As Double = CType(ref.BitField.UISettings, RangeUISettings).DisplayOffset
        Dim div As ULong = CType(divide, ULong)
        div = Math.Max(div, divideMin)
        div = Math.Min(div, divideMax)
        div -= divideOffset
        ref.SetBitFieldValue(Hex(div))
    End Sub
    ''' <summary>
    ''' Writes the bit length of the value rather than the value itself. For 8 (binary 1000) the
    ''' loop shifts four times, so shift is 4; it is then clamped to the display range and the
    ''' offset is removed as in UpdateDivideValue.
    ''' </summary>
    Public Sub UpdateExpDivideValue(divide As Double, ref As BitFieldContainer)
        Dim divideMin As Double = CType(ref.BitField.UISettings, RangeUISettings).DisplayMinimum
        Dim divideMax As Double = CType(ref.BitField.UISettings, RangeUISettings).DisplayMaximum
        Dim divideOffset As Double = CType(ref.BitField.UISettings, RangeUISettings).DisplayOffset
        Dim div As ULong = CType(divide, ULong)
        Dim shift As UShort = 0
        While div > 0
            shift = shift + 1
            div = div >> 1
        End While
        shift = Math.Max(shift, divideMin)
        shift = Math.Min(shift, divideMax)
        shift -= divideOffset
        ref.SetBitFieldValue(Hex(shift))
    End Sub
    ''' <summary>
    ''' Leading and trailing '/' are stripped so text like "/16" parses. Text that is not a number,
    ''' or Nothing, yields the current tuning word, so nothing is written. A negative entry is taken
    ''' as its absolute value.
    ''' </summary>
    Protected Function ExtractDivideValue(user_in As String) As Double
        Dim divide As Double = FreerunTuningWord

        Try
            divide = Math.Abs(Convert.ToDecimal(user_in.Trim("/"c)))
        Catch ex As FormatException
            ' do nothing
        Catch ex1 As NullReferenceException
            ' do nothing
        End Try

        Return divide
    End Function
    Protected Sub SetBitfieldLimits()
    End Sub
    Public Sub SetFreqLimits()
        ' Hz_to_MHz scales the 1 Hz to 500 MHz limits into the units used by FreqMin and FreqMax.
        FreqMin = 1 * Hz_to_MHz
        FreqMax = 500.0E6 * Hz_to_MHz
    End Sub
#End Region

#Region " Calculations "
    ''' <summary>
    ''' TotalDivide is 2^48 divided by the tuning word, so a word of 2^44 gives 16. A zero word
    ''' would divide by zero, so it falls back to 15 instead. The NCO frequency is recomputed
    ''' afterwards because it depends on the new divide.
    ''' </summary>
    Protected Sub CalcDivide()
        Dim num As Double = 2.0 ^ 48
        If FreerunTuningWord <> 0 Then
            TotalDivide = num / FreerunTuningWord
        Else
            TotalDivide = 15
        End If
        ' Now update NCO Freq
        CalcNcoFrequency()
    End Sub
    ''' <summary>
    ''' Active takes priority and means closed loop. Otherwise the first nonzero of Freerun,
    ''' Holdover and Switching names the state, in that order. The notify and event fire on every
    ''' call, even if nothing changed.
    ''' </summary>
    Protected Sub CalcOperatingState()
        If Active Then
            OperatingState = ""
            ClosedLoop = True
        Else
            ClosedLoop = False
            If Freerun Then
                OperatingState = "Freerun"
            ElseIf Holdover Then
                OperatingState = "Holdover"
            ElseIf Switching Then
                OperatingState = "Switching"
            Else
                OperatingState = ""
            End If
        End If
        NotifyPropertyChanged("OperatingState")
        RaiseEvent ClosedLoopUpdated(ClosedLoop)
    End Sub
    Protected Sub CalcNcoFrequency()
        ' TotalDivide starts at 1 and CalcDivide only sets positive values, so this division has a
        ' nonzero divisor. For example, Freq 100 with divide 16 gives 6.25.
        NcoFrequency = Freq / TotalDivide
        RaiseEvent NcoFrequencyChanged(NcoFrequency)
    End Sub
    ''' <summary>
    ''' Freq changes outside the tuning-word path, so the NCO frequency is refreshed here as well.
    ''' </summary>
    Protected Overrides Sub UpdateFreq()
        MyBase.UpdateFreq()
        CalcNcoFrequency()
    End Sub
#End Region

#Region " Register Updated Callbacks "
    Private Sub EnableBitfield(reg As DortaTor.Memory.Register)
        Dim temp As UShort = CType(channelRef.pd_reg.BitField.Data, UShort)
        If (EnableBitfieldValue <> temp) Or ForceUpdate Then
            EnableBitfieldValue = temp
            NotifyPropertyChanged("Enable")
            ' The bitfield is inverted: a value of 0 sets Enabled to True.
            Enabled = (temp = 0)
        End If
    End Sub
    Private Sub TuningWordHistoryBitfield(reg As DortaTor.Memory.Register)
        Dim temp As ULong = CType(channelRef.status.dpll_htw.BitField.Data, ULong)
        If (TuningWordHistoryBitfieldValue <> temp) Or ForceUpdate Then
            TuningWordHistoryBitfieldValue = temp
            NotifyPropertyChanged("TuningWordHistory")
        End If
    End Sub
    Private Sub FreerunTuningWordBitfield(reg As DortaTor.Memory.Register)
        Dim temp As ULong = CType(apiRef.ftw.BitField.Data, ULong)
        If (FreerunTuningWordBitfieldValue <> temp) Or ForceUpdate Then
            FreerunTuningWordBitfieldValue = temp
            ' The raw word is kept in two forms: the ULong cache for change detection and the
            ' Double used by CalcDivide and ExtractDivideValue.
            FreerunTuningWord = temp
            _ftwStr = FormatEmbeddedDivide(temp)
            NotifyPropertyChanged("FTW")
            CalcDivide()
        End If
    End Sub
    ''' <summary>
    ''' Registered only on dpll_pld, yet it also refreshes dpll_fld, so the frequency-lock state
    ''' updates only when this callback runs.
    ''' </summary>
    Private Sub LockedBitfields(reg As DortaTor.Memory.Register)
        Dim temp As UShort = CType(channelRef.status.dpll_pld.BitField.Data, UShort)
        If (PhaseLockedBitfieldValue <> temp) Or ForceUpdate Then
            PhaseLockedBitfieldValue = temp
            NotifyPropertyChanged("PhaseLocked")
            RaiseEvent PhaseLockedUpdated(temp <> 0)
        End If
        temp = CType(channelRef.status.dpll_fld.BitField.Data, UShort)
        If (FreqLockedBitfieldValue <> temp) Or ForceUpdate Then
            FreqLockedBitfieldValue = temp
            NotifyPropertyChanged("FreqLocked")
            RaiseEvent FreqLockedUpdated(temp <> 0)
        End If
    End Sub
    Private Sub OperationsBitfields(reg As DortaTor.Memory.Register)
        ' All four status caches are refreshed before CalcOperatingState runs, and it runs at most
        ' once. This avoids deriving the state from a mix of old and new bits.
        Dim update As Boolean = False

        Dim temp As UShort = CType(channelRef.status.dpll_freerun.BitField.Data, UShort)
        If (FreerunBitfieldValue <> temp) Or ForceUpdate Then
            FreerunBitfieldValue = temp
            update = True
        End If
        temp = CType(channelRef.status.dpll_holdover.BitField.Data, UShort)
        If (HoldoverBitfieldValue <> temp) Or ForceUpdate Then
            HoldoverBitfieldValue = temp
            update = True
        End If
        temp = CType(channelRef.status.dpll_switching.BitField.Data, UShort)
        If (SwitchingBitfieldValue <> temp) Or ForceUpdate Then
            SwitchingBitfieldValue = temp
            update = True
        End If
        temp = CType(channelRef.status.dpll_active.BitField.Data, UShort)
        If (ActiveBitfieldValue <> temp) Or ForceUpdate Then
            ActiveBitfieldValue = temp
            update = True
        End If
        If update Then
            CalcOperatingState()
        End If

    End Sub
    Private Sub StateBitfields(reg As DortaTor.Memory.Register)
        ' HTW Status
        Dim temp As UShort = CType(channelRef.status.dpll_htw_status.BitField.Data, UShort)
        If (HistoryAvailableBitfieldValue <> temp) Or ForceUpdate Then
            HistoryAvailableBitfieldValue = temp
            NotifyPropertyChanged("HistoryAvailable")
            RaiseEvent HistoryAvailableUpdated(temp <> 0)
        End If
    End Sub
    Private Sub InactiveProfileBitfield(reg As DortaTor.Memory.Register)
        Dim temp As UShort = CType(apiRef.inactive_profile_index.BitField.Data, UShort)
        If (InactiveProfileBitfieldValue <> temp) Or ForceUpdate Then
            ' Update the bitfield value
            InactiveProfileBitfieldValue = temp
            NotifyPropertyChanged("InactiveProfile")
            ' Fire event for views to respond to
            ' changes to DPLL Profile
            RaiseEvent InactiveProfileUpdated(temp)
        End If
    End Sub
    Private Sub ActiveProfileBitfield(reg As DortaTor.Memory.Register)
        Dim temp As UShort = CType(apiRef.dpll0_active_profile.BitField.Data, UShort)
        Dim profileIndex As UShort = 0
        Dim active As String = ""

        If (ActiveProfileBitfieldValue <> temp) Or ForceUpdate Then
            ' Update the bitfield value
            ActiveProfileBitfieldValue = temp
            active = ""

            ' TryGetValue leaves active as Nothing on a miss, so the Else branch sets the empty
            ' string explicitly.
            If _ActiveProfileDisplayValues.TryGetValue(ActiveProfileBitfieldValue, active) Then
                ' Fire event for views to respond to
                ' changes to DPLL Profile
                ActiveProfileDisplay = active
            Else
                ActiveProfileDisplay = ""
            End If


            NotifyPropertyChanged("ActiveProfileDisplay")
        End If

        ' This runs on every callback, not only on a change, so the isActive flags are rewritten
        ' each time. For example, a value of 8 gives index 4, which marks the fourth entry in
        ' Profiles (profile 3).
        If Not _profileIndexes.TryGetValue(ActiveProfileBitfieldValue, profileIndex) Then
            profileIndex = 0
        End If

        ' j starts at 1 to match the 1-based indexes from _profileIndexes. At most one profile ends
        ' up with isActive set.
        Dim j As Integer = 1
        For Each profile In Profiles
            If j = profileIndex Then
                profile.isActive = True
            Else
                profile.isActive = False
            End If
            j += 1
        Next


    End Sub
    Private Sub SyncEdgeBitfield(reg As DortaTor.Memory.Register)
        Dim temp As UShort = CType(channelRef.distribution.fbdiv_sync_edge.BitField.Data, UShort)
        If (SyncEdgeBitfieldValue <> temp) Or ForceUpdate Then
            ' A read of 0 writes 1 back through the SyncEdge setter. In that branch the cache
            ' keeps its old value, so only a nonzero read updates SyncEdgeBitfieldValue.
            If temp = 0 Then
                SyncEdge = 1
            Else
                SyncEdgeBitfieldValue = temp
            End If
        End If
    End Sub
#End Region

#Region " Exposed Properties "
    Private _ActiveProfileDisplay As String = "Inactive"
    Public Property ActiveProfileDisplay As String
        Get
            Return _ActiveProfileDisplay
        End Get
        Set(ByVal value As String)
            _ActiveProfileDisplay = value
        End Set
    End Property
    Public Event InactiveProfileUpdated(ByVal selection As UShort)
    ''' <summary>
    ''' The getter returns the cache. The setter writes only the bitfield, so the getter shows the
    ''' new value only after InactiveProfileBitfield has run.
    ''' </summary>
    Public Property InactiveProfile As UShort
        Get
            Return InactiveProfileBitfieldValue
        End Get
        Set(value As UShort)
            If (value <> InactiveProfile) Then
                apiRef.inactive_profile_index.SetBitFieldValue(Hex(value))
            End If
        End Set
    End Property
    Private _FreerunTuningWord As Double = 0
    Public Property FreerunTuningWord As Double
        Get
            Return _FreerunTuningWord
        End Get
        Set(ByVal value As Double)
            _FreerunTuningWord = value
        End Set
    End Property
    Private _ftwStr As String = "0"
    ''' <summary>
    ''' The getter returns the text formatted by FormatEmbeddedDivide. Text that does not parse
    ''' comes back from ExtractDivideValue as the current word, so it fails the inequality test and
    ''' nothing is written.
    ''' </summary>
    Public Property FTW As String
        Get
            Return _ftwStr
        End Get
        Set(ByVal value As String)
            Dim tuningWord As Double = ExtractDivideValue(value)
            If tuningWord <> FreerunTuningWord Then
                UpdateDivideValue(tuningWord, apiRef.ftw)
            End If
        End Set
    End Property
    Public Property TotalDivideDisplay As String = "/1"
    Public Event TotalDivideUpdated(ByVal Divide As Double)
    Private _divide As Double = 1
    ''' <summary>
    ''' Only an actual change updates the display text and raises TotalDivideUpdated. The
    ''' property-changed notice names TotalDivideDisplay, not TotalDivide.
    ''' </summary>
    Public Property TotalDivide As Double
        Get
            Return _divide
        End Get
        Set(ByVal value As Double)
            If (value <> _divide) Then
                _divide = value
                TotalDivideDisplay = FormatDivideDisplay(value)
                RaiseEvent TotalDivideUpdated(TotalDivide)
                NotifyPropertyChanged("TotalDivideDisplay")
            End If
        End Set
    End Property
    Public ReadOnly Property TuningWordHistory As ULong
        Get
            Return TuningWordHistoryBitfieldValue
        End Get
    End Property
    Public Event HistoryAvailableUpdated(ByVal state As Boolean)
    Public ReadOnly Property HistoryAvailable As UShort
        Get
            Return HistoryAvailableBitfieldValue
        End Get
    End Property
    Public Event PhaseLockedUpdated(ByVal state As Boolean)
    Public ReadOnly Property PhaseLocked As UShort
        Get
            Return PhaseLockedBitfieldValue
        End Get
    End Property
    Public Event FreqLockedUpdated(ByVal state As Boolean)
    Public ReadOnly Property FreqLocked As UShort
        Get
            Return FreqLockedBitfieldValue
        End Get
    End Property
    Public Event ClosedLoopUpdated(ByVal state As Boolean)
    Public ReadOnly Property Holdover As UShort
        Get
            Return HoldoverBitfieldValue
        End Get
    End Property
    Public ReadOnly Property Freerun As UShort
        Get
            Return FreerunBitfieldValue
        End Get
    End Property
    Public ReadOnly Property Switching As UShort
        Get
            Return SwitchingBitfieldValue
        End Get
    End Property
    Public ReadOnly Property Active As UShort
        Get
            Return ActiveBitfieldValue
        End Get
    End Property
    ''' <summary>
    ''' Set only by CalcOperatingState: True exactly when Active is nonzero.
    ''' </summary>
    Public Property ClosedLoop As Boolean = False
    Private _OperatingState As String = "Freerun"
    Public Property OperatingState As String
        Get
            Return _OperatingState
        End Get
        Set(ByVal value As String)
            _OperatingState = value
        End Set
    End Property
    Public Event NcoFrequencyChanged(ByVal freq As Double)
    Private _NcoFrequency As Double = 0
    Public Property NcoFrequency As Double
        Get
            Return _NcoFrequency
        End Get
        Set(ByVal value As Double)
            _NcoFrequency = value
        End Set
    End Property
    Private _SyncEdge As UShort = 0
    ''' <summary>
    ''' The setter writes the bitfield instead of _SyncEdge and skips the write when the value
    ''' equals the stored one.
    ''' </summary>
    Public Property SyncEdge As UShort
        Get
            Return _SyncEdge
        End Get
        Set(ByVal value As UShort)
            If (value <> SyncEdge) Then
                channelRef.distribution.fbdiv_sync_edge.SetBitFieldValue(Hex(value))
            End If
        End Set
    End Property
#End Region

#Region " Private Core Variables "
    ''' <summary>
    ''' These hold the last bitfield data each callback saw. The callbacks compare against them, so
    ''' setting one by hand can make the next matching read look unchanged and suppress its
    ''' notification.
    ''' </summary>
    Public Property EnableBitfieldValue As UShort = 0
    Public Property InactiveProfileBitfieldValue As UShort = 0
    Public Property FreerunTuningWordBitfieldValue As ULong = 0
    Public Property HistoryAvailableBitfieldValue As UShort = 0
    Public Property TuningWordHistoryBitfieldValue As ULong = 0
    Public Property PhaseLockedBitfieldValue As UShort = 0
    Public Property FreqLockedBitfieldValue As UShort = 0
    Public Property HoldoverBitfieldValue As UShort = 0
    Public Property FreerunBitfieldValue As UShort = 0
    Public Property SwitchingBitfieldValue As UShort = 0
    Public Property ActiveBitfieldValue As UShort = 0

    Public Property ActiveProfileBitfieldValue As UShort = 0
    Public Property SyncEdgeBitfieldValue As UShort = 0
#End Region

End Class
