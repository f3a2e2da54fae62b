' Builds the status node of a channel as a flat set of 21 bit fields, with no sub-levels or
' arrays. The constructor creates each field with its snake_case name, a PascalCase JSON name and
' this instance as parent. It then adds the field to the inherited _BitFields collection, keyed by
' that JSON name. Each public field and its keyed entry are therefore set from the same
' constructed value, and SyncExists runs last, once every field is in place.
Imports DortaTor.Common

Public Class channel_statusContainer
    Inherits hierarchyContainer

    Public apll_cal_busy As BitFieldContainer
    Public apll_cal_done As BitFieldContainer
    Public apll_ld As BitFieldContainer
    Public dpll_active As BitFieldContainer
    Public dpll_fld As BitFieldContainer
    Public dpll_fld_tub As BitFieldContainer
    Public dpll_freerun As BitFieldContainer
    Public dpll_holdover As BitFieldContainer
    Public dpll_htw As BitFieldContainer
    Public dpll_htw_status As BitFieldContainer
    Public dpll_pld As BitFieldContainer
    Public dpll_pld_tub As BitFieldContainer
    Public dpll_profile As BitFieldContainer
    Public dpll_ptc_status As BitFieldContainer
    Public dpll_switching As BitFieldContainer
    Public dpll_twc_status As BitFieldContainer
    Public faq_active As BitFieldContainer
    Public faq_completed As BitFieldContainer
    Public ph_ctrl_error As BitFieldContainer
    Public ph_slew_en As BitFieldContainer
    Public pll_all_ld As BitFieldContainer
    ''' <summary>
    ''' The arguments go straight to the base constructor together with False. The index is whatever
    ''' the parent supplies, and channelContainer supplies the empty string for this level.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        ' Each pair of lines follows the same pattern. The JSON name is the snake name with its
        ' underscores dropped and each word capitalised, so apll_cal_busy becomes ApllCalBusy. The
        ' Add key is read back from JsonName rather than repeated as a literal.
        apll_cal_busy = New BitFieldContainer("apll_cal_busy", "ApllCalBusy", Me)
        _BitFields.Add(apll_cal_busy.JsonName, apll_cal_busy)
        apll_cal_done = New BitFieldContainer("apll_cal_done", "ApllCalDone", Me)
        _BitFields.Add(apll_cal_done.JsonName, apll_cal_done)
        apll_ld = New BitFieldContainer("apll_ld", "ApllLd", Me)
        _BitFields.Add(apll_ld.JsonName, apll_ld)
        dpll_active = New BitFieldContainer("dpll_active", "DpllActive", Me)
        _BitFields.Add(dpll_active.JsonName, dpll_active)
        dpll_fld = New BitFieldContainer("dpll_fld", "DpllFld", Me)
        _BitFields.Add(dpll_fld.JsonName, dpll_fld)
        dpll_fld_tub = New BitFieldContainer("dpll_fld_tub", "DpllFldTub", Me)
        _BitFields.Add(dpll_fld_tub.JsonName, dpll_fld_tub)
        dpll_freerun = New BitFieldContainer("dpll_freerun", "DpllFreerun", Me)
        _BitFields.Add(dpll_freerun.JsonName, dpll_freerun)
        dpll_holdover = New BitFieldContainer("dpll_holdover", "DpllHoldover", Me)
        _BitFields.Add(dpll_holdover.JsonName, dpll_holdover)
        dpll_htw = New BitFieldContainer("dpll_htw", "DpllHtw", Me)
        _BitFields.Add(dpll_htw.JsonName, dpll_htw)
        dpll_htw_status = New BitFieldContainer("dpll_htw_status", "DpllHtwStatus", Me)
        _BitFields.Add(dpll_htw_status.JsonName, dpll_htw_status)
        dpll_pld = New BitFieldContainer("dpll_pld", "DpllPld", Me)
        _BitFields.Add(dpll_pld.JsonName, dpll_pld)
        dpll_pld_tub = New BitFieldContainer("dpll_pld_tub", "DpllPldTub", Me)
        _BitFields.Add(dpll_pld_tub.JsonName, dpll_pld_tub)
        ' dpll_profile is a single bit field here, separate from the six profile containers that
        ' channelContainer keeps in its Profile array.
        dpll_profile = New BitFieldContainer("dpll_profile", "DpllProfile", Me)
        _BitFields.Add(dpll_profile.JsonName, dpll_profile)
        dpll_ptc_status = New BitFieldContainer("dpll_ptc_status", "DpllPtcStatus", Me)
        _BitFields.Add(dpll_ptc_status.JsonName, dpll_ptc_status)
        dpll_switching = New BitFieldContainer("dpll_switching", "DpllSwitching", Me)
        _BitFields.Add(dpll_switching.JsonName, dpll_switching)
        dpll_twc_status = New BitFieldContainer("dpll_twc_status", "DpllTwcStatus", Me)
        _BitFields.Add(dpll_twc_status.JsonName, dpll_twc_status)
        faq_active = New BitFieldContainer("faq_active", "FaqActive", Me)
        _BitFields.Add(faq_active.JsonName, faq_active)
        ' irqs_mask_channelContainer also has a faq_completed field under the same JSON name,
        ' FaqCompleted. The two are separate objects, created in different constructors and each
        ' added through its own constructor's _BitFields call.
        faq_completed = New BitFieldContainer("faq_completed", "FaqCompleted", Me)
        _BitFields.Add(faq_completed.JsonName, faq_completed)
        ph_ctrl_error = New BitFieldContainer("ph_ctrl_error", "PhCtrlError", Me)
        _BitFields.Add(ph_ctrl_error.JsonName, ph_ctrl_error)
        ph_slew_en = New BitFieldContainer("ph_slew_en", "PhSlewEn", Me)
        _BitFields.Add(ph_slew_en.JsonName, ph_slew_en)
        pll_all_ld = New BitFieldContainer("pll_all_ld", "PllAllLd", Me)
        _BitFields.Add(pll_all_ld.JsonName, pll_all_ld)
        ' Called after the last Add, so it runs with all 21 fields registered.
        SyncExists()
    End Sub
End Class
