' Builds the in-memory model of one register block as a tree node: 67 bit-field objects, each held
' in its own public field, plus an array of six divider child containers. The constructor creates
' every bit field with two names, a snake_case name and a PascalCase JSON name, and passes Me so
' each field is tied to this container. It then files each one in the inherited _BitFields table
' under its JSON name. The divider array is filed in the inherited _Arrays table under "Divider",
' and SyncExists is called only once all of that registration is done. After construction, callers
' reach the same objects either through the typed public fields, through the divider accessor, or
' by JSON name through the inherited tables.
Imports DortaTor.Memory
Imports DortaTor.Hardware

''' <summary>
''' A node in the container hierarchy whose contents are fixed by the constructor. Nothing is added
''' or removed later in this class.
''' </summary>
Public Class channel_distributionContainer
   Inherits hierarchyContainer

   ''' <summary>
   ''' Each public field and the matching _BitFields entry refer to one and the same object, so a
   ''' value set through either path is seen by the other. If code later assigns a new object to one
   ''' of these fields, _BitFields still holds the old one and the two paths disagree.
   ''' </summary>
   Public auto_sync_mode As BitFieldContainer
   Public bypass_mute_retiming_a As BitFieldContainer
   Public bypass_mute_retiming_b As BitFieldContainer
   Public bypass_mute_retiming_c As BitFieldContainer
   Public clk2_en_a As BitFieldContainer
   Public clk2_en_b As BitFieldContainer
   Public clk2_en_c As BitFieldContainer
   Public clk2_sync_mask As BitFieldContainer
   Public coupled_mode_sync_en As BitFieldContainer
   ''' <summary>
   ''' The a, b and c fields and the doubled aa, bb and cc fields follow the same pattern as every
   ''' other field. Each gets its own object and its own JSON key, for example "DistAutoMuteMaskA"
   ''' and "DistAutoMuteMaskAa", so the keys differ only by the trailing letters.
   ''' </summary>
   Public dist_auto_mute_mask_a As BitFieldContainer
   Public dist_auto_mute_mask_aa As BitFieldContainer
   Public dist_auto_mute_mask_b As BitFieldContainer
   Public dist_auto_mute_mask_bb As BitFieldContainer
   Public dist_auto_mute_mask_c As BitFieldContainer
   Public dist_auto_mute_mask_cc As BitFieldContainer
   Public dist_auto_mute_mode As BitFieldContainer
   Public drvr_current_a As BitFieldContainer
   Public drvr_current_b As BitFieldContainer
   Public drvr_current_c As BitFieldContainer
   Public fbdiv_sync_edge As BitFieldContainer
   Public hcsl_en_a As BitFieldContainer
   Public hcsl_en_b As BitFieldContainer
   Public hcsl_en_c As BitFieldContainer
   Public mod_counter_a As BitFieldContainer
   Public mod_counter_b As BitFieldContainer
   Public mod_counter_c As BitFieldContainer
   Public mod_en_a As BitFieldContainer
   Public mod_en_b As BitFieldContainer
   Public mod_en_c As BitFieldContainer
   Public mod_nshot_en_a As BitFieldContainer
   Public mod_nshot_en_b As BitFieldContainer
   Public mod_nshot_en_c As BitFieldContainer
   Public mod_pol_a As BitFieldContainer
   Public mod_pol_b As BitFieldContainer
   Public mod_pol_c As BitFieldContainer
   Public mod_single_pulse_a As BitFieldContainer
   Public mod_single_pulse_b As BitFieldContainer
   Public mod_single_pulse_c As BitFieldContainer
   Public mod_step As BitFieldContainer
   Public nshot As BitFieldContainer
   Public nshot_en_a As BitFieldContainer
   Public nshot_en_aa As BitFieldContainer
   Public nshot_en_b As BitFieldContainer
   Public nshot_en_bb As BitFieldContainer
   Public nshot_en_c As BitFieldContainer
   Public nshot_en_cc As BitFieldContainer
   Public nshot_gap As BitFieldContainer
   Public nshot_retime_en As BitFieldContainer
   Public nshot_retime_to_mod As BitFieldContainer
   Public nshot_rqst_mode As BitFieldContainer
   Public output_mode_a As BitFieldContainer
   Public output_mode_b As BitFieldContainer
   Public output_mode_c As BitFieldContainer
   Public prbs_en_a As BitFieldContainer
   Public prbs_en_aa As BitFieldContainer
   Public prbs_en_b As BitFieldContainer
   Public prbs_en_bb As BitFieldContainer
   Public prbs_en_c As BitFieldContainer
   Public prbs_en_cc As BitFieldContainer
   Public ref_sync_en As BitFieldContainer
   ''' <summary>
   ''' The fields whose names end in _reg are built and registered exactly like the fields above
   ''' them. This class gives them no different handling.
   ''' </summary>
   Public dist_auto_mute_clear_reg As BitFieldContainer
   Public dist_autosync_clear_reg As BitFieldContainer
   Public dist_mute_all_drivers_reg As BitFieldContainer
   Public dist_nshot_request_reg As BitFieldContainer
   Public dist_reset_all_drivers_reg As BitFieldContainer
   Public dist_sync_reg As BitFieldContainer
   Public reset_pdiv_reg As BitFieldContainer
   ''' <summary>
   ''' Holds six divider child containers at positions 0 through 5. Because the same array object is
   ''' filed in _Arrays, writing a new element into a slot is visible through both routes. Assigning
   ''' a whole new array to this field would leave _Arrays pointing at the old one.
   ''' </summary>
   Public _divider() As channel_distribution_dividerContainer

   ''' <summary>
   ''' Everything the container owns is created here in one pass. The order that matters is that all
   ''' registration comes before the SyncExists call at the end. parent is declared ByRef but is
   ''' only passed on to the base constructor and is never reassigned in this method.
   ''' </summary>
   Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
      ' The base constructor runs first, so the inherited _BitFields and _Arrays tables are
      ' expected to be ready before the first Add below. The trailing False is passed through
      ' unchanged.
      MyBase.New(name, jsonName, index, parent, False)
      ' Each field follows the same two-step pattern: construct it with its snake_case name, its
      ' JSON name and Me as owner, then add it to _BitFields. Take auto_sync_mode as an example.
      ' It is created with "AutoSyncMode" as its JSON name, so the next line stores it under the
      ' key "AutoSyncMode".
      auto_sync_mode = New BitFieldContainer("auto_sync_mode", "AutoSyncMode", Me)
      ' The key comes from the object's own JsonName rather than a second literal. That means the
      ' stored key always matches the name the field was built with.
      _BitFields.Add(auto_sync_mode.JsonName, auto_sync_mode)
      bypass_mute_retiming_a = New BitFieldContainer("bypass_mute_retiming_a", "BypassMuteRetimingA", Me)
      _BitFields.Add(bypass_mute_retiming_a.JsonName, bypass_mute_retiming_a)
      bypass_mute_retiming_b = New BitFieldContainer("bypass_mute_retiming_b", "BypassMuteRetimingB", Me)
      _BitFields.Add(bypass_mute_retiming_b.JsonName, bypass_mute_retiming_b)
      bypass_mute_retiming_c = New BitFieldContainer("bypass_mute_retiming_c", "BypassMuteRetimingC", Me)
      _BitFields.Add(bypass_mute_retiming_c.JsonName, bypass_mute_retiming_c)
      clk2_en_a = New BitFieldContainer("clk2_en_a", "Clk2EnA", Me)
      _BitFields.Add(clk2_en_a.JsonName, clk2_en_a)
      clk2_en_b = New BitFieldContainer("clk2_en_b", "Clk2EnB", Me)
      _BitFields.Add(clk2_en_b.JsonName, clk2_en_b)
      clk2_en_c = New BitFieldContainer("clk2_en_c", "Clk2EnC", Me)
      _BitFields.Add(clk2_en_c.JsonName, clk2_en_c)
      clk2_sync_mask = New BitFieldContainer("clk2_sync_mask", "Clk2SyncMask", Me)
      _BitFields.Add(clk2_sync_mask.JsonName, clk2_sync_mask)
      coupled_mode_sync_en = New BitFieldContainer("coupled_mode_sync_en", "CoupledModeSyncEn", Me)
      _BitFields.Add(coupled_mode_sync_en.JsonName, coupled_mode_sync_en)
      dist_auto_mute_mask_a = New BitFieldContainer("dist_auto_mute_mask_a", "DistAutoMuteMaskA", Me)
      _BitFields.Add(dist_auto_mute_mask_a.JsonName, dist_auto_mute_mask_a)
      dist_auto_mute_mask_aa = New BitFieldContainer("dist_auto_mute_mask_aa", "DistAutoMuteMaskAa", Me)
      _BitFields.Add(dist_auto_mute_mask_aa.JsonName, dist_auto_mute_mask_aa)
      dist_auto_mute_mask_b = New BitFieldContainer("dist_auto_mute_mask_b", "DistAutoMuteMaskB", Me)
      _BitFields.Add(dist_auto_mute_mask_b.JsonName, dist_auto_mute_mask_b)
      dist_auto_mute_mask_bb = New BitFieldContainer("dist_auto_mute_mask_bb", "DistAutoMuteMaskBb", Me)
      _BitFields.Add(dist_auto_mute_mask_bb.JsonName, dist_auto_mute_mask_bb)
      dist_auto_mute_mask_c = New BitFieldContainer("dist_auto_mute_mask_c", "DistAutoMuteMaskC", Me)
      _BitFields.Add(dist_auto_mute_mask_c.JsonName, dist_auto_mute_mask_c)
      dist_auto_mute_mask_cc = New BitFieldContainer("dist_auto_mute_mask_cc", "DistAutoMuteMaskCc", Me)
      _BitFields.Add(dist_auto_mute_mask_cc.JsonName, dist_auto_mute_mask_cc)
      dist_auto_mute_mode = New BitFieldContainer("dist_auto_mute_mode", "DistAutoMuteMode", Me)
      _BitFields.Add(dist_auto_mute_mode.JsonName, dist_auto_mute_mode)
      drvr_current_a = New BitFieldContainer("drvr_current_a", "DrvrCurrentA", Me)
      _BitFields.Add(drvr_current_a.JsonName, drvr_current_a)
      drvr_current_b = New BitFieldContainer("drvr_current_b", "DrvrCurrentB", Me)
      _BitFields.Add(drvr_current_b.JsonName, drvr_current_b)
      drvr_current_c = New BitFieldContainer("drvr_current_c", "DrvrCurrentC", Me)
      _BitFields.Add(drvr_current_c.JsonName, drvr_current_c)
      fbdiv_sync_edge = New BitFieldContainer("fbdiv_sync_edge", "FbdivSyncEdge", Me)
      _BitFields.Add(fbdiv_sync_edge.JsonName, fbdiv_sync_edge)
      hcsl_en_a = New BitFieldContainer("hcsl_en_a", "HcslEnA", Me)
      _BitFields.Add(hcsl_en_a.JsonName, hcsl_en_a)
      hcsl_en_b = New BitFieldContainer("hcsl_en_b", "HcslEnB", Me)
      _BitFields.Add(hcsl_en_b.JsonName, hcsl_en_b)
      hcsl_en_c = New BitFieldContainer("hcsl_en_c", "HcslEnC", Me)
      _BitFields.Add(hcsl_en_c.JsonName, hcsl_en_c)
      mod_counter_a = New BitFieldContainer("mod_counter_a", "ModCounterA", Me)
      _BitFields.Add(mod_counter_a.JsonName, mod_counter_a)
      mod_counter_b = New BitFieldContainer("mod_counter_b", "ModCounterB", Me)
      _BitFields.Add(mod_counter_b.JsonName, mod_counter_b)
      mod_counter_c = New BitFieldContainer("mod_counter_c", "ModCounterC", Me)
      _BitFields.Add(mod_counter_c.JsonName, mod_counter_c)
      mod_en_a = New BitFieldContainer("mod_en_a", "ModEnA", Me)
      _BitFields.Add(mod_en_a.JsonName, mod_en_a)
      mod_en_b = New BitFieldContainer("mod_en_b", "ModEnB", Me)
      _BitFields.Add(mod_en_b.JsonName, mod_en_b)
      mod_en_c = New BitFieldContainer("mod_en_c", "ModEnC", Me)
      _BitFields.Add(mod_en_c.JsonName, mod_en_c)
      mod_nshot_en_a = New BitFieldContainer("mod_nshot_en_a", "ModNshotEnA", Me)
      _BitFields.Add(mod_nshot_en_a.JsonName, mod_nshot_en_a)
      mod_nshot_en_b = New BitFieldContainer("mod_nshot_en_b", "ModNshotEnB", Me)
      _BitFields.Add(mod_nshot_en_b.JsonName, mod_nshot_en_b)
      mod_nshot_en_c = New BitFieldContainer("mod_nshot_en_c", "ModNshotEnC", Me)
      _BitFields.Add(mod_nshot_en_c.JsonName, mod_nshot_en_c)
      mod_pol_a = New BitFieldContainer("mod_pol_a", "ModPolA", Me)
      _BitFields.Add(mod_pol_a.JsonName, mod_pol_a)
      mod_pol_b = New BitFieldContainer("mod_pol_b", "ModPolB", Me)
      _BitFields.Add(mod_pol_b.JsonName, mod_pol_b)
      mod_pol_c = New BitFieldContainer("mod_pol_c", "ModPolC", Me)
      _BitFields.Add(mod_pol_c.JsonName, mod_pol_c)
      mod_single_pulse_a = New BitFieldContainer("mod_single_pulse_a", "ModSinglePulseA", Me)
      _BitFields.Add(mod_single_pulse_a.JsonName, mod_single_pulse_a)
      mod_single_pulse_b = New BitFieldContainer("mod_single_pulse_b", "ModSinglePulseB", Me)
      _BitFields.Add(mod_single_pulse_b.JsonName, mod_single_pulse_b)
      mod_single_pulse_c = New BitFieldContainer("mod_single_pulse_c", "ModSinglePulseC", Me)
      _BitFields.Add(mod_single_pulse_c.JsonName, mod_single_pulse_c)
      mod_step = New BitFieldContainer("mod_step", "ModStep", Me)
      _BitFields.Add(mod_step.JsonName, mod_step)
      nshot = New BitFieldContainer("nshot", "Nshot", Me)
      _BitFields.Add(nshot.JsonName, nshot)
      nshot_en_a = New BitFieldContainer("nshot_en_a", "NshotEnA", Me)
      _BitFields.Add(nshot_en_a.JsonName, nshot_en_a)
      nshot_en_aa = New BitFieldContainer("nshot_en_aa", "NshotEnAa", Me)
      _BitFields.Add(nshot_en_aa.JsonName, nshot_en_aa)
      nshot_en_b = New BitFieldContainer("nshot_en_b", "NshotEnB", Me)
      _BitFields.Add(nshot_en_b.JsonName, nshot_en_b)
      nshot_en_bb = New BitFieldContainer("nshot_en_bb", "NshotEnBb", Me)
      _BitFields.Add(nshot_en_bb.JsonName, nshot_en_bb)
      nshot_en_c = New BitFieldContainer("nshot_en_c", "NshotEnC", Me)
      _BitFields.Add(nshot_en_c.JsonName, nshot_en_c)
      nshot_en_cc = New BitFieldContainer("nshot_en_cc", "NshotEnCc", Me)
      _BitFields.Add(nshot_en_cc.JsonName, nshot_en_cc)
      nshot_gap = New BitFieldContainer("nshot_gap", "NshotGap", Me)
      _BitFields.Add(nshot_gap.JsonName, nshot_gap)
      nshot_retime_en = New BitFieldContainer("nshot_retime_en", "NshotRetimeEn", Me)
      _BitFields.Add(nshot_retime_en.JsonName, nshot_retime_en)
      nshot_retime_to_mod = New BitFieldContainer("nshot_retime_to_mod", "NshotRetimeToMod", Me)
      _BitFields.Add(nshot_retime_to_mod.JsonName, nshot_retime_to_mod)
      nshot_rqst_mode = New BitFieldContainer("nshot_rqst_mode", "NshotRqstMode", Me)
      _BitFields.Add(nshot_rqst_mode.JsonName, nshot_rqst_mode)
      output_mode_a = New BitFieldContainer("output_mode_a", "OutputModeA", Me)
      _BitFields.Add(output_mode_a.JsonName, output_mode_a)
      output_mode_b = New BitFieldContainer("output_mode_b", "OutputModeB", Me)
      _BitFields.Add(output_mode_b.JsonName, output_mode_b)
      output_mode_c = New BitFieldContainer("output_mode_c", "OutputModeC", Me)
      _BitFields.Add(output_mode_c.JsonName, output_mode_c)
      prbs_en_a = New BitFieldContainer("prbs_en_a", "PrbsEnA", Me)
      _BitFields.Add(prbs_en_a.JsonName, prbs_en_a)
      prbs_en_aa = New BitFieldContainer("prbs_en_aa", "PrbsEnAa", Me)
      _BitFields.Add(prbs_en_aa.JsonName, prbs_en_aa)
      prbs_en_b = New BitFieldContainer("prbs_en_b", "PrbsEnB", Me)
      _BitFields.Add(prbs_en_b.JsonName, prbs_en_b)
      prbs_en_bb = New BitFieldContainer("prbs_en_bb", "PrbsEnBb", Me)
      _BitFields.Add(prbs_en_bb.JsonName, prbs_en_bb)
      prbs_en_c = New BitFieldContainer("prbs_en_c", "PrbsEnC", Me)
      _BitFields.Add(prbs_en_c.JsonName, prbs_en_c)
      prbs_en_cc = New BitFieldContainer("prbs_en_cc", "PrbsEnCc", Me)
      _BitFields.Add(prbs_en_cc.JsonName, prbs_en_cc)
      ref_sync_en = New BitFieldContainer("ref_sync_en", "RefSyncEn", Me)
      _BitFields.Add(ref_sync_en.JsonName, ref_sync_en)
      ' This is the last group of seven fields, registered the same way as the rest. In total 67
      ' fields are created and 67 Add calls are made, one per field.
      dist_auto_mute_clear_reg = New BitFieldContainer("dist_auto_mute_clear_reg", "DistAutoMuteClearReg", Me)
      _BitFields.Add(dist_auto_mute_clear_reg.JsonName, dist_auto_mute_clear_reg)
      dist_autosync_clear_reg = New BitFieldContainer("dist_autosync_clear_reg", "DistAutosyncClearReg", Me)
      _BitFields.Add(dist_autosync_clear_reg.JsonName, dist_autosync_clear_reg)
      dist_mute_all_drivers_reg = New BitFieldContainer("dist_mute_all_drivers_reg", "DistMuteAllDriversReg", Me)
      _BitFields.Add(dist_mute_all_drivers_reg.JsonName, dist_mute_all_drivers_reg)
      dist_nshot_request_reg = New BitFieldContainer("dist_nshot_request_reg", "DistNshotRequestReg", Me)
      _BitFields.Add(dist_nshot_request_reg.JsonName, dist_nshot_request_reg)
      dist_reset_all_drivers_reg = New BitFieldContainer("dist_reset_all_drivers_reg", "DistResetAllDriversReg", Me)
      _BitFields.Add(dist_reset_all_drivers_reg.JsonName, dist_reset_all_drivers_reg)
      dist_sync_reg = New BitFieldContainer("dist_sync_reg", "DistSyncReg", Me)
      _BitFields.Add(dist_sync_reg.JsonName, dist_sync_reg)
      reset_pdiv_reg = New BitFieldContainer("reset_pdiv_reg", "ResetPdivReg", Me)
      _BitFields.Add(reset_pdiv_reg.JsonName, reset_pdiv_reg)
      ' All six dividers share the name "divider" and the JSON name "Divider" and differ only in
      ' their index string. Each string matches its array position: the element at position 2 was
      ' built with "2". Every divider also receives Me, so each one is a child of this container.
      _divider = {New channel_distribution_dividerContainer("divider", "Divider", "0", Me), New channel_distribution_dividerContainer("divider", "Divider", "1", Me), New channel_distribution_dividerContainer("divider", "Divider", "2", Me), New channel_distribution_dividerContainer("divider", "Divider", "3", Me), New channel_distribution_dividerContainer("divider", "Divider", "4", Me), New channel_distribution_dividerContainer("divider", "Divider", "5", Me)}
      ' The whole array goes in under the single key "Divider" rather than one key per divider.
      ' Lookups through _Arrays therefore get all six together and must index within the array.
      _Arrays.Add("Divider", _divider)
      ' This call is placed last, after all 67 bit fields and the divider array are registered.
      ' Moving it earlier would call it on a container that is only partly filled.
      SyncExists()
   End Sub

   ''' <summary>
   ''' Gives typed access to one divider by position. It returns the same object that _Arrays holds
   ''' under "Divider".
   ''' </summary>
   Public Function divider(ByVal index As UShort) As channel_distribution_dividerContainer
      ' The index is used directly, with no range check of its own. UShort rules out negative
      ' values. Indexes 0 to 5 return a divider, and divider(3) returns the element built with
      ' index "3". Any value of 6 or more raises an IndexOutOfRangeException from the array
      ' access.
      Return _divider(index)
   End Function
End Class
