''' <summary>
''' Builds three nodes of a hierarchyContainer tree, each holding a fixed set of named bit fields.
''' Each constructor first passes name, jsonName, index and parent to the base constructor. It then
''' creates one BitFieldContainer per public field, giving it a snake_case name, a PascalCase JSON
''' name and Me as owner. Each new field is kept in its public field for typed access and also added
''' to the inherited _BitFields collection under its JSON name for lookup by string. SyncExists is
''' always the last call, made once every field has been added.
''' </summary>
Public Class channel_dpllContainer
    Inherits hierarchyContainer
    ''' <summary>
    ''' Each public field and its _BitFields entry come from the same construction step, so
    ''' assigning a new value to the field after the constructor will not change what the collection
    ''' holds under that key.
    ''' </summary>
    Public ftw As BitFieldContainer
    Public htw_delay_lock_freq As BitFieldContainer
    Public htw_delay_lock_phase As BitFieldContainer
    Public htw_delay_not_slewing As BitFieldContainer
    Public htw_holdoff As BitFieldContainer
    Public htw_pause_slewing As BitFieldContainer
    Public htw_pause_unlock_freq As BitFieldContainer
    Public htw_pause_unlock_phase As BitFieldContainer
    Public htw_persistent As BitFieldContainer
    Public htw_quick_start As BitFieldContainer
    Public htw_single_sample As BitFieldContainer
    Public htw_timer As BitFieldContainer
    Public inactive_profile_index As BitFieldContainer
    Public ng_tw_filter As BitFieldContainer
    Public offset_tc_filter As BitFieldContainer
    Public offset_tc_term_1_exp As BitFieldContainer
    Public offset_tc_term_1_sig As BitFieldContainer
    Public offset_tc_term_2_exp As BitFieldContainer
    Public offset_tc_term_2_sig As BitFieldContainer
    Public offset_tc_term_3_exp As BitFieldContainer
    Public offset_tc_term_3_sig As BitFieldContainer
    Public offset_tc_term_4_exp As BitFieldContainer
    Public offset_tc_term_4_sig As BitFieldContainer
    Public offset_tc_term_5_exp As BitFieldContainer
    Public offset_tc_term_5_sig As BitFieldContainer
    Public ptc_fixed As BitFieldContainer
    Public ptc_rate As BitFieldContainer
    Public twc As BitFieldContainer
    Public dpll_faq_complete_clear As BitFieldContainer
    Public dpll_faq_mode_first As BitFieldContainer
    Public dpll_faq_mode_freerun As BitFieldContainer
    Public dpll_faq_mode_holdover As BitFieldContainer
    Public dpll_faq_mode_nooutput As BitFieldContainer
    Public dpll_freerun_reg As BitFieldContainer
    Public dpll_holdover_reg As BitFieldContainer
    Public dpll_htw_clear_reg As BitFieldContainer
    Public dpll_select_manual As BitFieldContainer
    Public dpll_select_mode As BitFieldContainer
    ''' <summary>
    ''' dpll0_active_profile and the six numbered fields after it are seven separate entries, each
    ''' with its own key, not one field with sub-parts.
    ''' </summary>
    Public dpll0_active_profile As BitFieldContainer
    Public dpll0_active_profile0 As BitFieldContainer
    Public dpll0_active_profile1 As BitFieldContainer
    Public dpll0_active_profile2 As BitFieldContainer
    Public dpll0_active_profile3 As BitFieldContainer
    Public dpll0_active_profile4 As BitFieldContainer
    Public dpll0_active_profile5 As BitFieldContainer
    ''' <summary>
    ''' Creates and registers the 45 DPLL bit fields in declaration order, one create-and-Add pair
    ''' per field.
    ''' </summary>
    Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        ' The fifth argument is the constant False in all three classes here; what it controls is
        ' decided inside hierarchyContainer.
        MyBase.New(name, jsonName, index, parent, False)
        ' The first string is the snake_case name and the second is the PascalCase JSON name; only
        ' the second becomes the key in _BitFields.
        ftw = New BitFieldContainer("ftw", "Ftw", Me)
        ' The key is the JsonName, for example "Ftw" rather than ftw, so code that looks fields up
        ' by string must use the PascalCase form.
        _BitFields.Add(ftw.JsonName, ftw)
        htw_delay_lock_freq = New BitFieldContainer("htw_delay_lock_freq", "HtwDelayLockFreq", Me)
        _BitFields.Add(htw_delay_lock_freq.JsonName, htw_delay_lock_freq)
        htw_delay_lock_phase = New BitFieldContainer("htw_delay_lock_phase", "HtwDelayLockPhase", Me)
        _BitFields.Add(htw_delay_lock_phase.JsonName, htw_delay_lock_phase)
        htw_delay_not_slewing = New BitFieldContainer("htw_delay_not_slewing", "HtwDelayNotSlewing", Me)
        _BitFields.Add(htw_delay_not_slewing.JsonName, htw_delay_not_slewing)
        htw_holdoff = New BitFieldContainer("htw_holdoff", "HtwHoldoff", Me)
        _BitFields.Add(htw_holdoff.JsonName, htw_holdoff)
        htw_pause_slewing = New BitFieldContainer("htw_pause_slewing", "HtwPauseSlewing", Me)
        _BitFields.Add(htw_pause_slewing.JsonName, htw_pause_slewing)
        htw_pause_unlock_freq = New BitFieldContainer("htw_pause_unlock_freq", "HtwPauseUnlockFreq", Me)
        _BitFields.Add(htw_pause_unlock_freq.JsonName, htw_pause_unlock_freq)
        htw_pause_unlock_phase = New BitFieldContainer("htw_pause_unlock_phase", "HtwPauseUnlockPhase", Me)
        _BitFields.Add(htw_pause_unlock_phase.JsonName, htw_pause_unlock_phase)
        htw_persistent = New BitFieldContainer("htw_persistent", "HtwPersistent", Me)
        _BitFields.Add(htw_persistent.JsonName, htw_persistent)
        htw_quick_start = New BitFieldContainer("htw_quick_start", "HtwQuickStart", Me)
        _BitFields.Add(htw_quick_start.JsonName, htw_quick_start)
        htw_single_sample = New BitFieldContainer("htw_single_sample", "HtwSingleSample", Me)
        _BitFields.Add(htw_single_sample.JsonName, htw_single_sample)
        htw_timer = New BitFieldContainer("htw_timer", "HtwTimer", Me)
        _BitFields.Add(htw_timer.JsonName, htw_timer)
        inactive_profile_index = New BitFieldContainer("inactive_profile_index", "InactiveProfileIndex", Me)
        _BitFields.Add(inactive_profile_index.JsonName, inactive_profile_index)
        ng_tw_filter = New BitFieldContainer("ng_tw_filter", "NgTwFilter", Me)
        _BitFields.Add(ng_tw_filter.JsonName, ng_tw_filter)
        offset_tc_filter = New BitFieldContainer("offset_tc_filter", "OffsetTcFilter", Me)
        _BitFields.Add(offset_tc_filter.JsonName, offset_tc_filter)
        offset_tc_term_1_exp = New BitFieldContainer("offset_tc_term_1_exp", "OffsetTcTerm1Exp", Me)
        _BitFields.Add(offset_tc_term_1_exp.JsonName, offset_tc_term_1_exp)
        offset_tc_term_1_sig = New BitFieldContainer("offset_tc_term_1_sig", "OffsetTcTerm1Sig", Me)
        _BitFields.Add(offset_tc_term_1_sig.JsonName, offset_tc_term_1_sig)
        offset_tc_term_2_exp = New BitFieldContainer("offset_tc_term_2_exp", "OffsetTcTerm2Exp", Me)
        _BitFields.Add(offset_tc_term_2_exp.JsonName, offset_tc_term_2_exp)
        offset_tc_term_2_sig = New BitFieldContainer("offset_tc_term_2_sig", "OffsetTcTerm2Sig", Me)
        _BitFields.Add(offset_tc_term_2_sig.JsonName, offset_tc_term_2_sig)
        offset_tc_term_3_exp = New BitFieldContainer("offset_tc_term_3_exp", "OffsetTcTerm3Exp", Me)
        _BitFields.Add(offset_tc_term_3_exp.JsonName, offset_tc_term_3_exp)
        offset_tc_term_3_sig = New BitFieldContainer("offset_tc_term_3_sig", "OffsetTcTerm3Sig", Me)
        _BitFields.Add(offset_tc_term_3_sig.JsonName, offset_tc_term_3_sig)
        offset_tc_term_4_exp = New BitFieldContainer("offset_tc_term_4_exp", "OffsetTcTerm4Exp", Me)
        _BitFields.Add(offset_tc_term_4_exp.JsonName, offset_tc_term_4_exp)
        offset_tc_term_4_sig = New BitFieldContainer("offset_tc_term_4_sig", "OffsetTcTerm4Sig", Me)
        _BitFields.Add(offset_tc_term_4_sig.JsonName, offset_tc_term_4_sig)
        offset_tc_term_5_exp = New BitFieldContainer("offset_tc_term_5_exp", "OffsetTcTerm5Exp", Me)
        _BitFields.Add(offset_tc_term_5_exp.JsonName, offset_tc_term_5_exp)
        offset_tc_term_5_sig = New BitFieldContainer("offset_tc_term_5_sig", "OffsetTcTerm5Sig", Me)
        _BitFields.Add(offset_tc_term_5_sig.JsonName, offset_tc_term_5_sig)
        ptc_fixed = New BitFieldContainer("ptc_fixed", "PtcFixed", Me)
        _BitFields.Add(ptc_fixed.JsonName, ptc_fixed)
        ptc_rate = New BitFieldContainer("ptc_rate", "PtcRate", Me)
        _BitFields.Add(ptc_rate.JsonName, ptc_rate)
        twc = New BitFieldContainer("twc", "Twc", Me)
        _BitFields.Add(twc.JsonName, twc)
        dpll_faq_complete_clear = New BitFieldContainer("dpll_faq_complete_clear", "DpllFaqCompleteClear", Me)
        _BitFields.Add(dpll_faq_complete_clear.JsonName, dpll_faq_complete_clear)
        dpll_faq_mode_first = New BitFieldContainer("dpll_faq_mode_first", "DpllFaqModeFirst", Me)
        _BitFields.Add(dpll_faq_mode_first.JsonName, dpll_faq_mode_first)
        dpll_faq_mode_freerun = New BitFieldContainer("dpll_faq_mode_freerun", "DpllFaqModeFreerun", Me)
        _BitFields.Add(dpll_faq_mode_freerun.JsonName, dpll_faq_mode_freerun)
        dpll_faq_mode_holdover = New BitFieldContainer("dpll_faq_mode_holdover", "DpllFaqModeHoldover", Me)
        _BitFields.Add(dpll_faq_mode_holdover.JsonName, dpll_faq_mode_holdover)
        dpll_faq_mode_nooutput = New BitFieldContainer("dpll_faq_mode_nooutput", "DpllFaqModeNooutput", Me)
        _BitFields.Add(dpll_faq_mode_nooutput.JsonName, dpll_faq_mode_nooutput)
        dpll_freerun_reg = New BitFieldContainer("dpll_freerun_reg", "DpllFreerunReg", Me)
        _BitFields.Add(dpll_freerun_reg.JsonName, dpll_freerun_reg)
        dpll_holdover_reg = New BitFieldContainer("dpll_holdover_reg", "DpllHoldoverReg", Me)
        _BitFields.Add(dpll_holdover_reg.JsonName, dpll_holdover_reg)
        dpll_htw_clear_reg = New BitFieldContainer("dpll_htw_clear_reg", "DpllHtwClearReg", Me)
        _BitFields.Add(dpll_htw_clear_reg.JsonName, dpll_htw_clear_reg)
        dpll_select_manual = New BitFieldContainer("dpll_select_manual", "DpllSelectManual", Me)
        _BitFields.Add(dpll_select_manual.JsonName, dpll_select_manual)
        dpll_select_mode = New BitFieldContainer("dpll_select_mode", "DpllSelectMode", Me)
        _BitFields.Add(dpll_select_mode.JsonName, dpll_select_mode)
        ' The strings here do not come from the field name: dpll0_active_profile is registered as
        ' "profiles_active" and "ProfilesActive", so a string lookup must use those names rather
        ' than anything built from dpll0_active_profile.
        dpll0_active_profile = New BitFieldContainer("profiles_active", "ProfilesActive", Me)
        _BitFields.Add(dpll0_active_profile.JsonName, dpll0_active_profile)

        ' The six numbered fields follow one pattern: dpll0_active_profileN is keyed as
        ' "ProfileNActive", for example dpll0_active_profile3 becomes "Profile3Active". The digit
        ' in the key is the digit that ends the field name.
        dpll0_active_profile0 = New BitFieldContainer("profile0_active", "Profile0Active", Me)
        _BitFields.Add(dpll0_active_profile0.JsonName, dpll0_active_profile0)

        dpll0_active_profile1 = New BitFieldContainer("profile1_active", "Profile1Active", Me)
        _BitFields.Add(dpll0_active_profile1.JsonName, dpll0_active_profile1)

        dpll0_active_profile2 = New BitFieldContainer("profile2_active", "Profile2Active", Me)
        _BitFields.Add(dpll0_active_profile2.JsonName, dpll0_active_profile2)

        dpll0_active_profile3 = New BitFieldContainer("profile3_active", "Profile3Active", Me)
        _BitFields.Add(dpll0_active_profile3.JsonName, dpll0_active_profile3)

        dpll0_active_profile4 = New BitFieldContainer("profile4_active", "Profile4Active", Me)
        _BitFields.Add(dpll0_active_profile4.JsonName, dpll0_active_profile4)

        dpll0_active_profile5 = New BitFieldContainer("profile5_active", "Profile5Active", Me)
        _BitFields.Add(dpll0_active_profile5.JsonName, dpll0_active_profile5)

        ' Runs after the 45th Add, so every DPLL field is already in _BitFields when it is called.
        SyncExists()
    End Sub
End Class
''' <summary>
''' Holds the APLL channel's nine bit fields. Here every field name equals its first string
''' argument, so the key is simply that name in PascalCase, for example lf_c2 becomes "LfC2" and
''' fbdiv_ratio becomes "FbdivRatio".
''' </summary>
Public Class channel_apllContainer
    Inherits hierarchyContainer
    ''' <summary>
    ''' The fields are declared in alphabetical order of name, and the constructor adds them to
    ''' _BitFields in that same order.
    ''' </summary>
    Public cp_dc_direction As BitFieldContainer
    Public cp_dc_en As BitFieldContainer
    Public cp_dc_value As BitFieldContainer
    Public cp_man_current As BitFieldContainer
    Public cp_man_current_enable As BitFieldContainer
    Public fbdiv_ratio As BitFieldContainer
    Public lf_c2 As BitFieldContainer
    Public lf_r1 As BitFieldContainer
    Public lf_r3 As BitFieldContainer
    ''' <summary>
    ''' Follows the same sequence as the DPLL constructor: base construction first, then nine
    ''' create-and-Add pairs.
    ''' </summary>
    Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        cp_dc_direction = New BitFieldContainer("cp_dc_direction", "CpDcDirection", Me)
        _BitFields.Add(cp_dc_direction.JsonName, cp_dc_direction)
        cp_dc_en = New BitFieldContainer("cp_dc_en", "CpDcEn", Me)
        _BitFields.Add(cp_dc_en.JsonName, cp_dc_en)
        cp_dc_value = New BitFieldContainer("cp_dc_value", "CpDcValue", Me)
        _BitFields.Add(cp_dc_value.JsonName, cp_dc_value)
        cp_man_current = New BitFieldContainer("cp_man_current", "CpManCurrent", Me)
        _BitFields.Add(cp_man_current.JsonName, cp_man_current)
        cp_man_current_enable = New BitFieldContainer("cp_man_current_enable", "CpManCurrentEnable", Me)
        _BitFields.Add(cp_man_current_enable.JsonName, cp_man_current_enable)
        fbdiv_ratio = New BitFieldContainer("fbdiv_ratio", "FbdivRatio", Me)
        _BitFields.Add(fbdiv_ratio.JsonName, fbdiv_ratio)
        lf_c2 = New BitFieldContainer("lf_c2", "LfC2", Me)
        _BitFields.Add(lf_c2.JsonName, lf_c2)
        lf_r1 = New BitFieldContainer("lf_r1", "LfR1", Me)
        _BitFields.Add(lf_r1.JsonName, lf_r1)
        lf_r3 = New BitFieldContainer("lf_r3", "LfR3", Me)
        _BitFields.Add(lf_r3.JsonName, lf_r3)
        ' Called only once all nine APLL fields are in _BitFields.
        SyncExists()
    End Sub
End Class
''' <summary>
''' Holds the distribution divider channel's ten bit fields. The first six keep their field names as
''' their strings, but the four dist_ctrl fields are registered under shorter names.
''' </summary>
Public Class channel_distribution_dividerContainer
    Inherits hierarchyContainer
    ''' <summary>
    ''' The six fields from divide to pw_ctrl_en are in alphabetical order; the four dist_ctrl
    ''' fields come after them rather than sorting in among them.
    ''' </summary>
    Public divide As BitFieldContainer
    Public half_divide As BitFieldContainer
    Public max_phase_slew_step As BitFieldContainer
    Public phase As BitFieldContainer
    Public phase_slew_mode As BitFieldContainer
    Public pw_ctrl_en As BitFieldContainer
    ''' <summary>
    ''' Each of these four field names contains an "_a" segment that the registered names lack. For
    ''' example, dist_ctrl_a_mute is stored as "dist_ctrl_mute" and "DistCtrlMute", so string
    ''' lookups must leave out the "a".
    ''' </summary>
    Public dist_ctrl_a_mute As BitFieldContainer
    Public dist_ctrl_a_reset As BitFieldContainer
    Public dist_ctrl_drv_a_pd As BitFieldContainer
    Public dist_ctrl_drv_a_reset As BitFieldContainer
    Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        ' divide and half_divide become the separate keys "Divide" and "HalfDivide", and the two
        ' entries are independent of each other.
        divide = New BitFieldContainer("divide", "Divide", Me)
        _BitFields.Add(divide.JsonName, divide)
        half_divide = New BitFieldContainer("half_divide", "HalfDivide", Me)
        _BitFields.Add(half_divide.JsonName, half_divide)
        max_phase_slew_step = New BitFieldContainer("max_phase_slew_step", "MaxPhaseSlewStep", Me)
        _BitFields.Add(max_phase_slew_step.JsonName, max_phase_slew_step)
        phase = New BitFieldContainer("phase", "Phase", Me)
        _BitFields.Add(phase.JsonName, phase)
        phase_slew_mode = New BitFieldContainer("phase_slew_mode", "PhaseSlewMode", Me)
        _BitFields.Add(phase_slew_mode.JsonName, phase_slew_mode)
        pw_ctrl_en = New BitFieldContainer("pw_ctrl_en", "PwCtrlEn", Me)
        _BitFields.Add(pw_ctrl_en.JsonName, pw_ctrl_en)
        ' From here on the first string differs from the field name, so keys for this group cannot
        ' be derived from the field identifiers.
        dist_ctrl_a_mute = New BitFieldContainer("dist_ctrl_mute", "DistCtrlMute", Me)
        _BitFields.Add(dist_ctrl_a_mute.JsonName, dist_ctrl_a_mute)
        dist_ctrl_a_reset = New BitFieldContainer("dist_ctrl_reset", "DistCtrlReset", Me)
        _BitFields.Add(dist_ctrl_a_reset.JsonName, dist_ctrl_a_reset)
        dist_ctrl_drv_a_pd = New BitFieldContainer("dist_ctrl_drv_pd", "DistCtrlDrvPd", Me)
        _BitFields.Add(dist_ctrl_drv_a_pd.JsonName, dist_ctrl_drv_a_pd)
        dist_ctrl_drv_a_reset = New BitFieldContainer("dist_ctrl_drv_reset", "DistCtrlDrvReset", Me)
        _BitFields.Add(dist_ctrl_drv_a_reset.JsonName, dist_ctrl_drv_a_reset)
        ' Called only after the tenth Add, the same position it takes in the other two
        ' constructors.
        SyncExists()
    End Sub
End Class
