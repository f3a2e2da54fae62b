''' <summary>
''' Groups 29 named bit fields under one hierarchy node, and exposes each both as a public field and
''' through the inherited _BitFields collection keyed by its JSON name. The constructor first hands
''' name, jsonName, index and parent to the base constructor. It then creates every field, passing
''' Me as its parent argument, and calls SyncExists once the whole set is registered. Callers can
''' reach a field by member name, such as apll_cal_end, or look it up by JSON name, such as
''' "ApllCalEnd".
''' </summary>
Public Class irqs_clear_channelContainer
    Inherits hierarchyContainer

    ''' <summary>
    ''' Each public field and its _BitFields entry hold the same BitFieldContainer instance, so a
    ''' change made through one path is seen through the other.
    ''' </summary>
    Public apll_cal_end As BitFieldContainer
    Public apll_cal_start As BitFieldContainer
    Public apll_lock As BitFieldContainer
    Public apll_unlock As BitFieldContainer
    Public dist_sync As BitFieldContainer
    Public enter_hitless As BitFieldContainer
    Public exit_hitless As BitFieldContainer
    Public faq_completed As BitFieldContainer
    Public faq_started As BitFieldContainer
    Public freerun As BitFieldContainer
    Public freq_clamp As BitFieldContainer
    Public freq_unclamp As BitFieldContainer
    Public holdover As BitFieldContainer
    Public htw_update As BitFieldContainer
    Public lock_freq As BitFieldContainer
    Public lock_phase As BitFieldContainer
    Public n_div_pps_error As BitFieldContainer
    ''' <summary>
    ''' profile_0 through profile_5 are six separate fields whose JSON names drop the underscore
    ''' before the digit, giving Profile0 to Profile5.
    ''' </summary>
    Public profile_0 As BitFieldContainer
    Public profile_1 As BitFieldContainer
    Public profile_2 As BitFieldContainer
    Public profile_3 As BitFieldContainer
    Public profile_4 As BitFieldContainer
    Public profile_5 As BitFieldContainer
    Public ptc_active As BitFieldContainer
    Public ptc_inactive As BitFieldContainer
    Public step_detected As BitFieldContainer
    Public switching As BitFieldContainer
    Public unlock_freq As BitFieldContainer
    Public unlock_phase As BitFieldContainer

    ''' <summary>
    ''' The index and parent arguments are only forwarded to the base constructor, together with a
    ''' fixed False, and nothing else in this class uses them.
    ''' </summary>
    Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)

        ' Every field follows the same two steps: construct it with a snake_case name and a
        ' PascalCase JSON name, then add it under that JSON name. A new field needs both steps, or
        ' it is reachable only by member name.
        apll_cal_end = New BitFieldContainer("apll_cal_end", "ApllCalEnd", Me)
        _BitFields.Add(apll_cal_end.JsonName, apll_cal_end)

        apll_cal_start = New BitFieldContainer("apll_cal_start", "ApllCalStart", Me)
        _BitFields.Add(apll_cal_start.JsonName, apll_cal_start)

        apll_lock = New BitFieldContainer("apll_lock", "ApllLock", Me)
        _BitFields.Add(apll_lock.JsonName, apll_lock)

        apll_unlock = New BitFieldContainer("apll_unlock", "ApllUnlock", Me)
        _BitFields.Add(apll_unlock.JsonName, apll_unlock)

        dist_sync = New BitFieldContainer("dist_sync", "DistSync", Me)
        _BitFields.Add(dist_sync.JsonName, dist_sync)

        enter_hitless = New BitFieldContainer("enter_hitless", "EnterHitless", Me)
        _BitFields.Add(enter_hitless.JsonName, enter_hitless)

        exit_hitless = New BitFieldContainer("exit_hitless", "ExitHitless", Me)
        _BitFields.Add(exit_hitless.JsonName, exit_hitless)

        faq_completed = New BitFieldContainer("faq_completed", "FaqCompleted", Me)
        _BitFields.Add(faq_completed.JsonName, faq_completed)

        faq_started = New BitFieldContainer("faq_started", "FaqStarted", Me)
        _BitFields.Add(faq_started.JsonName, faq_started)

        freerun = New BitFieldContainer("freerun", "Freerun", Me)
        _BitFields.Add(freerun.JsonName, freerun)

        freq_clamp = New BitFieldContainer("freq_clamp", "FreqClamp", Me)
        _BitFields.Add(freq_clamp.JsonName, freq_clamp)

        freq_unclamp = New BitFieldContainer("freq_unclamp", "FreqUnclamp", Me)
        _BitFields.Add(freq_unclamp.JsonName, freq_unclamp)

        holdover = New BitFieldContainer("holdover", "Holdover", Me)
        _BitFields.Add(holdover.JsonName, holdover)

        htw_update = New BitFieldContainer("htw_update", "HtwUpdate", Me)
        _BitFields.Add(htw_update.JsonName, htw_update)

        lock_freq = New BitFieldContainer("lock_freq", "LockFreq", Me)
        _BitFields.Add(lock_freq.JsonName, lock_freq)

        lock_phase = New BitFieldContainer("lock_phase", "LockPhase", Me)
        _BitFields.Add(lock_phase.JsonName, lock_phase)

        ' The JSON name comes from the snake_case name by capitalising each word and removing the
        ' underscores, so n_div_pps_error becomes NDivPpsError.
        n_div_pps_error = New BitFieldContainer("n_div_pps_error", "NDivPpsError", Me)
        _BitFields.Add(n_div_pps_error.JsonName, n_div_pps_error)

        profile_0 = New BitFieldContainer("profile_0", "Profile0", Me)
        _BitFields.Add(profile_0.JsonName, profile_0)

        profile_1 = New BitFieldContainer("profile_1", "Profile1", Me)
        _BitFields.Add(profile_1.JsonName, profile_1)

        profile_2 = New BitFieldContainer("profile_2", "Profile2", Me)
        _BitFields.Add(profile_2.JsonName, profile_2)

        profile_3 = New BitFieldContainer("profile_3", "Profile3", Me)
        _BitFields.Add(profile_3.JsonName, profile_3)

        profile_4 = New BitFieldContainer("profile_4", "Profile4", Me)
        _BitFields.Add(profile_4.JsonName, profile_4)

        profile_5 = New BitFieldContainer("profile_5", "Profile5", Me)
        _BitFields.Add(profile_5.JsonName, profile_5)

        ptc_active = New BitFieldContainer("ptc_active", "PtcActive", Me)
        _BitFields.Add(ptc_active.JsonName, ptc_active)

        ptc_inactive = New BitFieldContainer("ptc_inactive", "PtcInactive", Me)
        _BitFields.Add(ptc_inactive.JsonName, ptc_inactive)

        step_detected = New BitFieldContainer("step_detected", "StepDetected", Me)
        _BitFields.Add(step_detected.JsonName, step_detected)

        switching = New BitFieldContainer("switching", "Switching", Me)
        _BitFields.Add(switching.JsonName, switching)

        ' Keys must stay distinct: UnlockFreq and LockFreq differ only by a prefix, so a copied
        ' line that keeps the wrong JSON name would register two fields under the same key.
        unlock_freq = New BitFieldContainer("unlock_freq", "UnlockFreq", Me)
        _BitFields.Add(unlock_freq.JsonName, unlock_freq)

        unlock_phase = New BitFieldContainer("unlock_phase", "UnlockPhase", Me)
        _BitFields.Add(unlock_phase.JsonName, unlock_phase)


        ' SyncExists is called only after all 29 fields are added, so any work it does over this
        ' node's bit fields covers the complete set. Calling it earlier would leave the later
        ' fields out.
        SyncExists()
    End Sub

End Class
