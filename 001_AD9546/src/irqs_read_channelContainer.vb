' Groups 29 named bit fields under one node of a hierarchy of containers. The constructor first
' attaches the node to its parent through the base constructor. It then builds each
' BitFieldContainer with this node as its owner and registers it in the inherited _BitFields
' collection under its JSON name. Only after every field is registered does it call SyncExists.
' Callers can reach each bit field either through its public field or by JSON name through
' _BitFields.
Imports DortaTor.Memory

Public Class irqs_read_channelContainer
    Inherits hierarchyContainer

    ''' <summary>
    ''' Each public field holds the same object that the constructor adds to _BitFields. Code can
    ''' use the typed member, and lookups by JSON name still find the same instance.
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
    ''' The name, jsonName and index arguments go unchanged to the base constructor, along with a
    ''' fixed False flag. This class adds no logic beyond creating and registering its bit fields.
    ''' </summary>
    Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        ' VB requires the base constructor call to come first. The registrations below depend on
        ' the inherited _BitFields collection.
        MyBase.New(name, jsonName, index, parent, False)


' Every field follows the same two steps: create it with Me as owner, then add it keyed by its
' JsonName rather than its snake_case name. The steps run in alphabetical order of the snake_case
' names.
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

' The JSON name capitalises each underscore-separated part and drops the underscores. For example,
' n_div_pps_error becomes NDivPpsError.
n_div_pps_error = New BitFieldContainer("n_div_pps_error", "NDivPpsError", Me)
_BitFields.Add(n_div_pps_error.JsonName, n_div_pps_error)

' profile_0 through profile_5 make six separate entries. Their JSON names keep the digit and lose
' the underscore, so profile_0 becomes Profile0.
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

' ptc_active and ptc_inactive are two independent bit fields, not one field with two states.
ptc_active = New BitFieldContainer("ptc_active", "PtcActive", Me)
_BitFields.Add(ptc_active.JsonName, ptc_active)

ptc_inactive = New BitFieldContainer("ptc_inactive", "PtcInactive", Me)
_BitFields.Add(ptc_inactive.JsonName, ptc_inactive)

step_detected = New BitFieldContainer("step_detected", "StepDetected", Me)
_BitFields.Add(step_detected.JsonName, step_detected)

switching = New BitFieldContainer("switching", "Switching", Me)
_BitFields.Add(switching.JsonName, switching)

' unlock_freq and unlock_phase sit apart from lock_freq and lock_phase because the additions
' follow alphabetical order, not pairing.
unlock_freq = New BitFieldContainer("unlock_freq", "UnlockFreq", Me)
_BitFields.Add(unlock_freq.JsonName, unlock_freq)

unlock_phase = New BitFieldContainer("unlock_phase", "UnlockPhase", Me)
_BitFields.Add(unlock_phase.JsonName, unlock_phase)

        ' SyncExists runs only after all 29 bit fields are in _BitFields, so it sees the complete
        ' set. Any field added after this call would not be covered by it.
        SyncExists()
    End Sub

End Class
