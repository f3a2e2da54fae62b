' Declares the register tree for reference inputs, an auxiliary NCO and several Dclk blocks. Each
' class derives from hierarchyContainer and builds its own children in its constructor. Leaf
' values are BitFieldContainer objects stored in _BitFields under their JSON name. Sub-blocks go
' into _Levels, or into _Arrays when a block is repeated. Every constructor first calls the base
' constructor, then registers all of its children, and calls SyncExists last, so that call sees
' the complete set of children.
Imports System.Numerics
Imports AD9546.Constants
Imports DortaTor.Memory

''' <summary>
''' Groups the demodulator settings of a reference input as seven leaf bit fields. It has no
''' sub-levels, and refsContainer creates it under the JSON key Demod.
''' </summary>
Public Class refs_demodContainer
    Inherits hierarchyContainer

    Public demod_bandsel As BitFieldContainer
    Public enable As BitFieldContainer

    Public mod_counter_en As BitFieldContainer
    Public mod_polarity As BitFieldContainer
    Public polarity_en As BitFieldContainer
    Public sen As BitFieldContainer
    Public syncedge As BitFieldContainer


    ''' <summary>
    ''' Each child is created with three values: its register name, its JSON name and Me as owner.
    ''' It is then stored in _BitFields under that JSON name. Lookups by key must therefore use the
    ''' second constructor argument, not the VB field name. For example, the field enable is reached
    ''' as EnableBf.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        demod_bandsel = New BitFieldContainer("bandsel", "Bandsel", Me)
        _BitFields.Add(demod_bandsel.JsonName, demod_bandsel)
        enable = New BitFieldContainer("enable_bf", "EnableBf", Me)
        _BitFields.Add(enable.JsonName, enable)
        ' The VB field name and the registered name differ here: mod_counter_en is stored as
        ' persistence_en and keyed PersistenceEn. Code that searches _BitFields by key must use
        ' PersistenceEn.
        mod_counter_en = New BitFieldContainer("persistence_en", "PersistenceEn", Me)
        _BitFields.Add(mod_counter_en.JsonName, mod_counter_en)
        ' mod_polarity is registered as expected_polarity, JSON key ExpectedPolarity. polarity_en
        ' and sen below are also renamed, to PolarityDetectModeEn and Sensitivity.
        mod_polarity = New BitFieldContainer("expected_polarity", "ExpectedPolarity", Me)
        _BitFields.Add(mod_polarity.JsonName, mod_polarity)
        polarity_en = New BitFieldContainer("polarity_detect_mode_en", "PolarityDetectModeEn", Me)
        _BitFields.Add(polarity_en.JsonName, polarity_en)
        sen = New BitFieldContainer("sensitivity", "Sensitivity", Me)
        _BitFields.Add(sen.JsonName, sen)
        syncedge = New BitFieldContainer("sync_edge", "SyncEdge", Me)
        _BitFields.Add(syncedge.JsonName, syncedge)
        ' Runs only after all seven fields are in _BitFields. A field added after this line would
        ' not be part of that pass.
        SyncExists()
    End Sub

End Class

''' <summary>
''' Holds the period-monitoring settings and reference-monitor status bits of a reference input as
''' fifteen leaf fields. refsContainer creates it under the JSON key Period.
''' </summary>
Public Class refs_periodContainer
    Inherits hierarchyContainer

    Public r As BitFieldContainer
    Public hysteresis As BitFieldContainer
    Public period As BitFieldContainer
    Public tolerance_jitter As BitFieldContainer
    Public tolerance_offset As BitFieldContainer
    Public validation_timer As BitFieldContainer

    Public refmona_bypass_reg As BitFieldContainer
    Public refmona_fault_reg As BitFieldContainer
    Public refmona_timeout_reg As BitFieldContainer
    Public refmon_a_status_fast As BitFieldContainer
    Public refmon_a_status_fault As BitFieldContainer
    Public refmon_a_status_jitter As BitFieldContainer
    Public refmon_a_status_los As BitFieldContainer
    Public refmon_a_status_slow As BitFieldContainer
    Public refmon_a_status_valid As BitFieldContainer

    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        ' The one-letter field r is registered with the register name r and the JSON key R.
        r = New BitFieldContainer("r", "R", Me)
        _BitFields.Add(r.JsonName, r)
        hysteresis = New BitFieldContainer("hysteresis", "Hysteresis", Me)
        _BitFields.Add(hysteresis.JsonName, hysteresis)
        ' The VB field period is registered as nominal, so its JSON key is Nominal, not Period.
        ' Within refsContainer, the key Period belongs to the enclosing level instead.
        period = New BitFieldContainer("nominal", "Nominal", Me)
        _BitFields.Add(period.JsonName, period)
        tolerance_jitter = New BitFieldContainer("tolerance_jitter", "ToleranceJitter", Me)
        _BitFields.Add(tolerance_jitter.JsonName, tolerance_jitter)
        tolerance_offset = New BitFieldContainer("tolerance_offset", "ToleranceOffset", Me)
        _BitFields.Add(tolerance_offset.JsonName, tolerance_offset)
        validation_timer = New BitFieldContainer("validation_timer", "ValidationTimer", Me)
        _BitFields.Add(validation_timer.JsonName, validation_timer)
        ' The refmona_ prefix in these three VB names is dropped in the registered names. For
        ' example, refmona_bypass_reg is keyed RefmonBypassReg.
        refmona_bypass_reg = New BitFieldContainer("refmon_bypass_reg", "RefmonBypassReg", Me)
        _BitFields.Add(refmona_bypass_reg.JsonName, refmona_bypass_reg)
        refmona_fault_reg = New BitFieldContainer("refmon_fault_reg", "RefmonFaultReg", Me)
        _BitFields.Add(refmona_fault_reg.JsonName, refmona_fault_reg)
        refmona_timeout_reg = New BitFieldContainer("refmon_timeout_reg", "RefmonTimeoutReg", Me)
        _BitFields.Add(refmona_timeout_reg.JsonName, refmona_timeout_reg)
        ' Likewise, the refmon_a_status_* fields drop the _a_ part when registered.
        ' refmon_a_status_fast becomes refmon_status_fast, key RefmonStatusFast.
        refmon_a_status_fast = New BitFieldContainer("refmon_status_fast", "RefmonStatusFast", Me)
        _BitFields.Add(refmon_a_status_fast.JsonName, refmon_a_status_fast)
        refmon_a_status_fault = New BitFieldContainer("refmon_status_fault", "RefmonStatusFault", Me)
        _BitFields.Add(refmon_a_status_fault.JsonName, refmon_a_status_fault)
        refmon_a_status_jitter = New BitFieldContainer("refmon_status_jitter", "RefmonStatusJitter", Me)
        _BitFields.Add(refmon_a_status_jitter.JsonName, refmon_a_status_jitter)
        refmon_a_status_los = New BitFieldContainer("refmon_status_los", "RefmonStatusLos", Me)
        _BitFields.Add(refmon_a_status_los.JsonName, refmon_a_status_los)
        refmon_a_status_slow = New BitFieldContainer("refmon_status_slow", "RefmonStatusSlow", Me)
        _BitFields.Add(refmon_a_status_slow.JsonName, refmon_a_status_slow)
        refmon_a_status_valid = New BitFieldContainer("refmon_status_valid", "RefmonStatusValid", Me)
        _BitFields.Add(refmon_a_status_valid.JsonName, refmon_a_status_valid)
        ' SyncExists runs only after all fifteen fields have been added.
        SyncExists()
    End Sub

End Class


''' <summary>
''' Top-level container for one reference input. It holds no bit fields of its own, only three
''' sub-levels. Those sub-levels are reached either through the public fields or through _Levels by
''' JSON name.
''' </summary>
Public Class refsContainer
    Inherits hierarchyContainer

    Public receiver As refs_receiverContainer
    Public demod As refs_demodContainer
    Public period As refs_periodContainer
    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        ' Sub-levels are passed an empty index because each one appears only once. They go into
        ' _Levels rather than _BitFields, which keeps structural children apart from leaf fields.
        receiver = New refs_receiverContainer("receiver", "Receiver", "", Me)
        _Levels.Add(receiver.JsonName, receiver)
        demod = New refs_demodContainer("demod", "Demod", "", Me)
        _Levels.Add(demod.JsonName, demod)
        period = New refs_periodContainer("period", "Period", "", Me)
        _Levels.Add(period.JsonName, period)
        ' Called after all three levels are registered, so the pass covers the whole subtree built
        ' above.
        SyncExists()
    End Sub

End Class

''' <summary>
''' Collects the auxiliary NCO's frequency, cycle, delta, pulse-width and tag settings as seventeen
''' leaf fields with no sub-levels.
''' </summary>
Public Class aux_ncoContainer
    Inherits hierarchyContainer

    Public cycle_abs As BitFieldContainer
    Public cycle_rel As BitFieldContainer
    Public cycle_type As BitFieldContainer
    Public delta As BitFieldContainer
    Public delta_rate As BitFieldContainer
    Public delta_t As BitFieldContainer
    Public delta_type As BitFieldContainer
    Public delta_ui As BitFieldContainer
    Public freq_center As BitFieldContainer
    Public freq_offset As BitFieldContainer
    Public pulse_width_exponent As BitFieldContainer
    Public pulse_width_significand As BitFieldContainer

    Public tag_delta As BitFieldContainer
    Public tag_ratio As BitFieldContainer
    Public pps0_delta_overflow As BitFieldContainer
    Public pps0_delta_slewing As BitFieldContainer
    Public ppstime_0 As BitFieldContainer


    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        cycle_abs = New BitFieldContainer("cycle_abs", "CycleAbs", Me)
        _BitFields.Add(cycle_abs.JsonName, cycle_abs)
        cycle_rel = New BitFieldContainer("cycle_rel", "CycleRel", Me)
        _BitFields.Add(cycle_rel.JsonName, cycle_rel)
        cycle_type = New BitFieldContainer("cycle_type", "CycleType", Me)
        _BitFields.Add(cycle_type.JsonName, cycle_type)
        delta = New BitFieldContainer("delta", "Delta", Me)
        _BitFields.Add(delta.JsonName, delta)
        delta_rate = New BitFieldContainer("delta_rate", "DeltaRate", Me)
        _BitFields.Add(delta_rate.JsonName, delta_rate)
        ' delta_t keeps its underscore in the JSON key (Delta_t), unlike the CamelCase keys around
        ' it. The key string must be matched exactly.
        delta_t = New BitFieldContainer("delta_t", "Delta_t", Me)
        _BitFields.Add(delta_t.JsonName, delta_t)
        delta_type = New BitFieldContainer("delta_type", "DeltaType", Me)
        _BitFields.Add(delta_type.JsonName, delta_type)
        delta_ui = New BitFieldContainer("delta_ui", "DeltaUi", Me)
        _BitFields.Add(delta_ui.JsonName, delta_ui)
        freq_center = New BitFieldContainer("freq_center", "FreqCenter", Me)
        _BitFields.Add(freq_center.JsonName, freq_center)
        freq_offset = New BitFieldContainer("freq_offset", "FreqOffset", Me)
        _BitFields.Add(freq_offset.JsonName, freq_offset)
        pulse_width_exponent = New BitFieldContainer("pulse_width_exponent", "PulseWidthExponent", Me)
        _BitFields.Add(pulse_width_exponent.JsonName, pulse_width_exponent)
        pulse_width_significand = New BitFieldContainer("pulse_width_significand", "PulseWidthSignificand", Me)
        _BitFields.Add(pulse_width_significand.JsonName, pulse_width_significand)

        tag_delta = New BitFieldContainer("tag_delta", "TagDelta", Me)
        _BitFields.Add(tag_delta.JsonName, tag_delta)
        tag_ratio = New BitFieldContainer("tag_ratio", "TagRatio", Me)
        _BitFields.Add(tag_ratio.JsonName, tag_ratio)
        ' These VB names carry a pps0_ prefix that the registered names lack. pps0_delta_overflow
        ' is keyed DeltaOverflow and pps0_delta_slewing is keyed DeltaSlewing.
        pps0_delta_overflow = New BitFieldContainer("delta_overflow", "DeltaOverflow", Me)
        _BitFields.Add(pps0_delta_overflow.JsonName, pps0_delta_overflow)
        pps0_delta_slewing = New BitFieldContainer("delta_slewing", "DeltaSlewing", Me)
        _BitFields.Add(pps0_delta_slewing.JsonName, pps0_delta_slewing)
        ' ppstime_0 is registered under the register name clock, JSON key Clock.
        ppstime_0 = New BitFieldContainer("clock", "Clock", Me)
        _BitFields.Add(ppstime_0.JsonName, ppstime_0)
        ' SyncExists runs only after the last of the seventeen fields is added.
        SyncExists()
    End Sub

End Class

''' <summary>
''' One profile of a Dclk domain, made up of seven leaf fields. Dclk_DomainContainer builds two
''' instances of this class, which differ only by index.
''' </summary>
Public Class Dclk_Domain_ProfileContainer
    Inherits hierarchyContainer

    Public den As BitFieldContainer
    Public enable As BitFieldContainer
    Public freq_source As BitFieldContainer
    Public num As BitFieldContainer
    Public skew As BitFieldContainer
    Public tod_source As BitFieldContainer
    Public tod_source_tag As BitFieldContainer

    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        den = New BitFieldContainer("den", "Den", Me)
        _BitFields.Add(den.JsonName, den)
        enable = New BitFieldContainer("enable", "Enable", Me)
        _BitFields.Add(enable.JsonName, enable)
        freq_source = New BitFieldContainer("freq_source", "FreqSource", Me)
        _BitFields.Add(freq_source.JsonName, freq_source)
        num = New BitFieldContainer("num", "Num", Me)
        _BitFields.Add(num.JsonName, num)
        skew = New BitFieldContainer("skew", "Skew", Me)
        _BitFields.Add(skew.JsonName, skew)

        tod_source = New BitFieldContainer("tod_source", "TodSource", Me)
        _BitFields.Add(tod_source.JsonName, tod_source)
        tod_source_tag = New BitFieldContainer("tod_source_tag", "TodSourceTag", Me)
        _BitFields.Add(tod_source_tag.JsonName, tod_source_tag)
        SyncExists()
    End Sub
End Class

''' <summary>
''' Time-of-day settings and status of a Dclk domain, made up of seven leaf fields.
''' </summary>
Public Class Dclk_Domain_Time_Of_DayContainer
    Inherits hierarchyContainer
    Public guard_adjustment As BitFieldContainer
    Public guard_bypass_lock As BitFieldContainer
    Public guard_latency As BitFieldContainer
    Public offset As BitFieldContainer
    Public slew_limit As BitFieldContainer
    Public tod_slewing As BitFieldContainer
    Public tod_sync_error As BitFieldContainer

    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        guard_adjustment = New BitFieldContainer("guard_adjustment", "GuardAdjustment", Me)
        _BitFields.Add(guard_adjustment.JsonName, guard_adjustment)
        guard_bypass_lock = New BitFieldContainer("guard_bypass_lock", "GuardBypassLock", Me)
        _BitFields.Add(guard_bypass_lock.JsonName, guard_bypass_lock)
        guard_latency = New BitFieldContainer("guard_latency", "GuardLatency", Me)
        _BitFields.Add(guard_latency.JsonName, guard_latency)

        offset = New BitFieldContainer("offset", "Offset", Me)
        _BitFields.Add(offset.JsonName, offset)

        slew_limit = New BitFieldContainer("slew_limit", "SlewLimit", Me)
        _BitFields.Add(slew_limit.JsonName, slew_limit)

        ' tod_slewing and tod_sync_error lose their tod_ prefix when registered. Their keys are
        ' Slewing and SyncError.
        tod_slewing = New BitFieldContainer("slewing", "Slewing", Me)
        _BitFields.Add(tod_slewing.JsonName, tod_slewing)
        tod_sync_error = New BitFieldContainer("sync_error", "SyncError", Me)
        _BitFields.Add(tod_sync_error.JsonName, tod_sync_error)
        SyncExists()
    End Sub
End Class

''' <summary>
''' DPLL settings and state of a Dclk domain, made up of twelve leaf fields and no sub-levels.
''' </summary>
Public Class Dclk_Domain_DpllContainer
    Inherits hierarchyContainer
    Public closed_bandwidth As BitFieldContainer
    Public closed_src_path As BitFieldContainer
    Public active As BitFieldContainer
    Public active_source As BitFieldContainer
    Public lock_drain As BitFieldContainer
    Public lock_fill As BitFieldContainer
    Public lock_stability As BitFieldContainer
    Public lock_threshold As BitFieldContainer
    Public locked As BitFieldContainer
    Public ready As BitFieldContainer

    Public source0_valid As BitFieldContainer
    Public source1_valid As BitFieldContainer

    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        closed_bandwidth = New BitFieldContainer("closed_bandwidth", "ClosedBandwidth", Me)
        _BitFields.Add(closed_bandwidth.JsonName, closed_bandwidth)
        closed_src_path = New BitFieldContainer("closed_src_path", "ClosedSrcPath", Me)
        _BitFields.Add(closed_src_path.JsonName, closed_src_path)
        active = New BitFieldContainer("active", "Active", Me)
        _BitFields.Add(active.JsonName, active)
        active_source = New BitFieldContainer("active_source", "ActiveSource", Me)
        _BitFields.Add(active_source.JsonName, active_source)
        lock_drain = New BitFieldContainer("lock_drain", "LockDrain", Me)
        _BitFields.Add(lock_drain.JsonName, lock_drain)
        lock_fill = New BitFieldContainer("lock_fill", "LockFill", Me)
        _BitFields.Add(lock_fill.JsonName, lock_fill)
        lock_stability = New BitFieldContainer("lock_stability", "LockStability", Me)
        _BitFields.Add(lock_stability.JsonName, lock_stability)
        lock_threshold = New BitFieldContainer("lock_threshold", "LockThreshold", Me)
        _BitFields.Add(lock_threshold.JsonName, lock_threshold)
        locked = New BitFieldContainer("locked", "Locked", Me)
        _BitFields.Add(locked.JsonName, locked)
        ready = New BitFieldContainer("ready", "Ready", Me)
        _BitFields.Add(ready.JsonName, ready)

        ' The two source-valid flags are separate fields rather than an array. Each one is reached
        ' by its own key, Source0Valid or Source1Valid.
        source0_valid = New BitFieldContainer("source0_valid", "Source0Valid", Me)
        _BitFields.Add(source0_valid.JsonName, source0_valid)
        source1_valid = New BitFieldContainer("source1_valid", "Source1Valid", Me)
        _BitFields.Add(source1_valid.JsonName, source1_valid)
        SyncExists()
    End Sub
End Class

''' <summary>
''' Represents one Dclk domain, combining a repeated Profile block with single Time_Of_Day and Dpll
''' levels.
''' </summary>
Public Class Dclk_DomainContainer
    Inherits hierarchyContainer

    ''' <summary>
    ''' A fixed array of two profile containers, filled by the constructor. It is public, so callers
    ''' can reach it directly as well as through Profile().
    ''' </summary>
    Public _Profile As Dclk_Domain_ProfileContainer()
    Public Time_Of_Day As Dclk_Domain_Time_Of_DayContainer
    Public Dpll As Dclk_Domain_DpllContainer

    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        ' Both profiles share the name and JSON name Profile and are told apart only by their
        ' index strings "0" and "1". The array position matches the index string: element 0 has
        ' index "0".
        _Profile = New Dclk_Domain_ProfileContainer() {New Dclk_Domain_ProfileContainer("Profile", "Profile", "0", Me), New Dclk_Domain_ProfileContainer("Profile", "Profile", "1", Me)}
        ' The whole array is registered in _Arrays under the literal key "Profile", not under a
        ' JsonName property. Repeated blocks are therefore found there, not in _Levels.
        _Arrays.Add("Profile", _Profile)

        ' Time_Of_Day is stored under its JSON key TimeOfDay, which differs from the VB field
        ' name. Dpll uses the same string for both.
        Time_Of_Day = New Dclk_Domain_Time_Of_DayContainer("Time_Of_Day", "TimeOfDay", "", Me)
        _Levels.Add(Time_Of_Day.JsonName, Time_Of_Day)
        Dpll = New Dclk_Domain_DpllContainer("Dpll", "Dpll", "", Me)
        _Levels.Add(Dpll.JsonName, Dpll)

        ' SyncExists runs only after the profile array and both levels are registered.
        SyncExists()
    End Sub

    ''' <summary>
    ''' Returns the stored profile object at the given position, with no bounds check of its own.
    ''' Profile(1) yields the profile with index "1". Profile(2) or higher exceeds the two-element
    ''' array and raises IndexOutOfRangeException.
    ''' </summary>
    Public Function Profile(ByVal index As UInt16) As Dclk_Domain_ProfileContainer
        Return _Profile(index)
    End Function
End Class

''' <summary>
''' Settings of a Dclk UTS block, made up of six leaf fields with identical VB and register names.
''' </summary>
Public Class Dclk_UtsContainer
    Inherits hierarchyContainer

    Public enable As BitFieldContainer
    Public flags As BitFieldContainer
    Public format As BitFieldContainer
    Public offset As BitFieldContainer
    Public source As BitFieldContainer
    Public tag As BitFieldContainer


    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        enable = New BitFieldContainer("enable", "Enable", Me)
        _BitFields.Add(enable.JsonName, enable)
        flags = New BitFieldContainer("flags", "Flags", Me)
        _BitFields.Add(flags.JsonName, flags)
        format = New BitFieldContainer("format", "Format", Me)
        _BitFields.Add(format.JsonName, format)

        offset = New BitFieldContainer("offset", "Offset", Me)
        _BitFields.Add(offset.JsonName, offset)
        source = New BitFieldContainer("source", "Source", Me)
        _BitFields.Add(source.JsonName, source)
        tag = New BitFieldContainer("tag", "Tag", Me)
        _BitFields.Add(tag.JsonName, tag)
        SyncExists()
    End Sub
End Class


''' <summary>
''' Settings and status of a Dclk IUTS block, made up of four leaf fields.
''' </summary>
Public Class Dclk_IutsContainer
    Inherits hierarchyContainer

    Public bypass_lock As BitFieldContainer
    Public offset As BitFieldContainer
    Public valid As BitFieldContainer
    Public iuts0_ready As BitFieldContainer


    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        bypass_lock = New BitFieldContainer("bypass_lock", "BypassLock", Me)
        _BitFields.Add(bypass_lock.JsonName, bypass_lock)
        offset = New BitFieldContainer("offset", "Offset", Me)
        _BitFields.Add(offset.JsonName, offset)
        valid = New BitFieldContainer("valid", "Valid", Me)
        _BitFields.Add(valid.JsonName, valid)
        ' iuts0_ready is registered without its prefix, as ready with the key Ready.
        iuts0_ready = New BitFieldContainer("ready", "Ready", Me)
        _BitFields.Add(iuts0_ready.JsonName, iuts0_ready)
        SyncExists()
    End Sub
End Class

''' <summary>
''' Settings of a Dclk sink, made up of seven leaf fields. The fields span destination, format, time
''' values, restart and timecode.
''' </summary>
Public Class Dclk_SinkContainer
    Inherits hierarchyContainer


    Public destination As BitFieldContainer
    Public format As BitFieldContainer
    Public nanoseconds As BitFieldContainer
    Public restart As BitFieldContainer
    Public seconds As BitFieldContainer
    Public subseconds As BitFieldContainer
    Public timecode As BitFieldContainer

    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        destination = New BitFieldContainer("destination", "Destination", Me)
        _BitFields.Add(destination.JsonName, destination)
        format = New BitFieldContainer("format", "Format", Me)
        _BitFields.Add(format.JsonName, format)
        nanoseconds = New BitFieldContainer("nanoseconds", "Nanoseconds", Me)
        _BitFields.Add(nanoseconds.JsonName, nanoseconds)

        restart = New BitFieldContainer("restart", "Restart", Me)
        _BitFields.Add(restart.JsonName, restart)
        seconds = New BitFieldContainer("seconds", "Seconds", Me)
        _BitFields.Add(seconds.JsonName, seconds)
        subseconds = New BitFieldContainer("subseconds", "Subseconds", Me)
        _BitFields.Add(subseconds.JsonName, subseconds)
        timecode = New BitFieldContainer("timecode", "Timecode", Me)
        _BitFields.Add(timecode.JsonName, timecode)
        ' SyncExists is called once the seventh field is registered.
        SyncExists()
    End Sub
End Class
