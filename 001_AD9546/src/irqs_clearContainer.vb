' Builds one node of a named register hierarchy that holds interrupt clear bit fields, each
' reachable both as a public field and by its JSON name. The constructor creates every
' BitFieldContainer with Me as its parent and adds it to the inherited _BitFields collection under
' its JsonName. It then builds two channel sub-containers with indexes "0" and "1" and registers
' them together under "Channel" in the inherited _Arrays collection. SyncExists runs only after
' all of that, and channel(index) gives typed access to the same two objects held in that array.
Imports Newtonsoft.Json
Imports DortaTor.Memory
Imports AD9546.Components
Imports Clock.Components
Public Class irqs_clearContainer
    Inherits hierarchyContainer
    ''' <summary>
    ''' Every public BitFieldContainer field below holds the same object that the constructor stores
    ''' in _BitFields, so code can reach a field by member name or by JSON-name lookup and get one
    ''' shared instance. Adding a field takes three matching edits: the declaration here, the New
    ''' call and the _BitFields.Add line.
    ''' </summary>
    Public aux_dpll_fault As BitFieldContainer
    Public aux_dpll_lock As BitFieldContainer
    Public aux_dpll_unfault As BitFieldContainer
    Public aux_dpll_unlock As BitFieldContainer
    ''' <summary>
    ''' The dclk group mixes paired flags: invalid0/valid0 and invalid1/valid1 come in numbered
    ''' pairs, as do lock/unlock and tod_slew_start/tod_slew_end. Keep both members of a pair in
    ''' step when changing one.
    ''' </summary>
    Public dclk_deactivate As BitFieldContainer
    Public dclk_invalid0 As BitFieldContainer
    Public dclk_invalid1 As BitFieldContainer
    Public dclk_lock As BitFieldContainer
    Public dclk_primary As BitFieldContainer
    Public dclk_ready As BitFieldContainer
    Public dclk_secondary As BitFieldContainer
    Public dclk_tod_error As BitFieldContainer
    Public dclk_tod_slew_end As BitFieldContainer
    Public dclk_tod_slew_start As BitFieldContainer
    Public dclk_unlock As BitFieldContainer
    Public dclk_valid0 As BitFieldContainer
    Public dclk_valid1 As BitFieldContainer
    ''' <summary>
    ''' Fields are declared in alphabetical order of their snake-case names, and the constructor
    ''' builds them in the same order. That order sets the order of insertion into _BitFields.
    ''' </summary>
    Public dskew_available As BitFieldContainer
    Public eeprom_complete As BitFieldContainer
    Public eeprom_fault As BitFieldContainer
    ''' <summary>
    ''' iuts0 and iuts1 each carry a valid and an invalid flag, and pps and timestamp use the same
    ''' 0/1 numbering, so the numbered groups here have exactly two members each.
    ''' </summary>
    Public iuts0_invalid As BitFieldContainer
    Public iuts0_valid As BitFieldContainer
    Public iuts1_invalid As BitFieldContainer
    Public iuts1_valid As BitFieldContainer
    Public pps0_event As BitFieldContainer
    Public pps1_event As BitFieldContainer
    ''' <summary>
    ''' refa, refaa, refb and refbb each get the same four members: fault, pps_error, unfault and
    ''' valid. refaux0 to refaux3 repeat that set, so a change to one reference's flags usually has
    ''' to be repeated across all eight groups, here and in the constructor.
    ''' </summary>
    Public refa_fault As BitFieldContainer
    Public refa_pps_error As BitFieldContainer
    Public refa_unfault As BitFieldContainer
    Public refa_valid As BitFieldContainer
    Public refaa_fault As BitFieldContainer
    Public refaa_pps_error As BitFieldContainer
    Public refaa_unfault As BitFieldContainer
    Public refaa_valid As BitFieldContainer
    ''' <summary>
    ''' The refaux groups are numbered 0 to 3 in the snake name but use "Refaux0"…"Refaux3" in the
    ''' JSON name, so only the first letter is capitalised, not the "aux" part.
    ''' </summary>
    Public refaux0_fault As BitFieldContainer
    Public refaux0_pps_error As BitFieldContainer
    Public refaux0_unfault As BitFieldContainer
    Public refaux0_valid As BitFieldContainer
    Public refaux1_fault As BitFieldContainer
    Public refaux1_pps_error As BitFieldContainer
    Public refaux1_unfault As BitFieldContainer
    Public refaux1_valid As BitFieldContainer
    Public refaux2_fault As BitFieldContainer
    Public refaux2_pps_error As BitFieldContainer
    Public refaux2_unfault As BitFieldContainer
    Public refaux2_valid As BitFieldContainer
    Public refaux3_fault As BitFieldContainer
    Public refaux3_pps_error As BitFieldContainer
    Public refaux3_unfault As BitFieldContainer
    Public refaux3_valid As BitFieldContainer
    Public refb_fault As BitFieldContainer
    Public refb_pps_error As BitFieldContainer
    Public refb_unfault As BitFieldContainer
    Public refb_valid As BitFieldContainer
    Public refbb_fault As BitFieldContainer
    Public refbb_pps_error As BitFieldContainer
    Public refbb_unfault As BitFieldContainer
    Public refbb_valid As BitFieldContainer
    ''' <summary>
    ''' skew, sysclk, temperature, timestamp, uts and watchdog flags have no reference or channel
    ''' suffix and sit directly on this node rather than under a channel.
    ''' </summary>
    Public skew_limit_exceeded As BitFieldContainer
    Public skew_update As BitFieldContainer
    Public sysclk_cal_end As BitFieldContainer
    Public sysclk_cal_start As BitFieldContainer
    Public sysclk_lock As BitFieldContainer
    Public sysclk_stable As BitFieldContainer
    Public sysclk_unlock As BitFieldContainer
    Public temperature_warning As BitFieldContainer
    Public timestamp0_event As BitFieldContainer
    Public timestamp1_event As BitFieldContainer
    Public uts_available As BitFieldContainer
    Public uts_error As BitFieldContainer
    Public uts_update As BitFieldContainer
    Public watchdog As BitFieldContainer
    ''' <summary>
    ''' The five fields ending in _reg follow the single-event flags and break the alphabetical
    ''' order. They are built and registered in that same trailing position with the same pattern as
    ''' every other bit field.
    ''' </summary>
    Public irq_all_clear_reg As BitFieldContainer
    Public irq_common_clear_reg As BitFieldContainer
    Public irq_pll0_clear_reg As BitFieldContainer
    Public irq_pll1_clear_reg As BitFieldContainer
    Public wd_clear_reg As BitFieldContainer
    ''' <summary>
    ''' Fixed two-element array filled once in the constructor. The same array object is also stored
    ''' in _Arrays, so replacing an element here replaces it for lookups through "Channel" too.
    ''' </summary>
    Public _channel() As irqs_clear_channelContainer
    ''' <summary>
    ''' name, jsonName and index are passed straight to the base class. parent is the node this
    ''' container hangs under, while Me becomes the parent of every child created below.
    ''' </summary>
    Public Sub New( name as String,  jsonName As String,  index As String,  ByRef parent As hierarchyContainer)
        ' The base constructor runs first, so _BitFields and _Arrays are set up before any child
        ' is added to them. The fifth argument is passed as the fixed value False.
        MyBase.New(name, jsonName, index, parent, False)
        ' Each child is created with a snake-case name, a PascalCase JSON name and Me as parent,
        ' and only then added. The Add call reads JsonName from the new object, so the creation
        ' must come before the Add.
        Me.aux_dpll_fault = New BitFieldContainer( "aux_dpll_fault",  "AuxDpllFault", Me )
        ' _BitFields is keyed by JsonName, not by the snake-case name. Every JSON name in this
        ' constructor is distinct, and a new field must keep that true to avoid clashing with an
        ' existing key.
        Me._BitFields.Add(aux_dpll_fault.JsonName, aux_dpll_fault)
        Me.aux_dpll_lock = New BitFieldContainer( "aux_dpll_lock",  "AuxDpllLock", Me )
        Me._BitFields.Add(aux_dpll_lock.JsonName, aux_dpll_lock)
        Me.aux_dpll_unfault = New BitFieldContainer( "aux_dpll_unfault",  "AuxDpllUnfault", Me )
        Me._BitFields.Add(aux_dpll_unfault.JsonName, aux_dpll_unfault)
        Me.aux_dpll_unlock = New BitFieldContainer( "aux_dpll_unlock",  "AuxDpllUnlock", Me )
        Me._BitFields.Add(aux_dpll_unlock.JsonName, aux_dpll_unlock)
        Me.dclk_deactivate = New BitFieldContainer( "dclk_deactivate",  "DclkDeactivate", Me )
        Me._BitFields.Add(dclk_deactivate.JsonName, dclk_deactivate)
        Me.dclk_invalid0 = New BitFieldContainer( "dclk_invalid0",  "DclkInvalid0", Me )
        Me._BitFields.Add(dclk_invalid0.JsonName, dclk_invalid0)
        Me.dclk_invalid1 = New BitFieldContainer( "dclk_invalid1",  "DclkInvalid1", Me )
        Me._BitFields.Add(dclk_invalid1.JsonName, dclk_invalid1)
        Me.dclk_lock = New BitFieldContainer( "dclk_lock",  "DclkLock", Me )
        Me._BitFields.Add(dclk_lock.JsonName, dclk_lock)
        Me.dclk_primary = New BitFieldContainer( "dclk_primary",  "DclkPrimary", Me )
        Me._BitFields.Add(dclk_primary.JsonName, dclk_primary)
        Me.dclk_ready = New BitFieldContainer( "dclk_ready",  "DclkReady", Me )
        Me._BitFields.Add(dclk_ready.JsonName, dclk_ready)
        Me.dclk_secondary = New BitFieldContainer( "dclk_secondary",  "DclkSecondary", Me )
        Me._BitFields.Add(dclk_secondary.JsonName, dclk_secondary)
        Me.dclk_tod_error = New BitFieldContainer( "dclk_tod_error",  "DclkTodError", Me )
        Me._BitFields.Add(dclk_tod_error.JsonName, dclk_tod_error)
        Me.dclk_tod_slew_end = New BitFieldContainer( "dclk_tod_slew_end",  "DclkTodSlewEnd", Me )
        Me._BitFields.Add(dclk_tod_slew_end.JsonName, dclk_tod_slew_end)
        Me.dclk_tod_slew_start = New BitFieldContainer( "dclk_tod_slew_start",  "DclkTodSlewStart", Me )
        Me._BitFields.Add(dclk_tod_slew_start.JsonName, dclk_tod_slew_start)
        Me.dclk_unlock = New BitFieldContainer( "dclk_unlock",  "DclkUnlock", Me )
        Me._BitFields.Add(dclk_unlock.JsonName, dclk_unlock)
        Me.dclk_valid0 = New BitFieldContainer( "dclk_valid0",  "DclkValid0", Me )
        Me._BitFields.Add(dclk_valid0.JsonName, dclk_valid0)
        Me.dclk_valid1 = New BitFieldContainer( "dclk_valid1",  "DclkValid1", Me )
        Me._BitFields.Add(dclk_valid1.JsonName, dclk_valid1)
        Me.dskew_available = New BitFieldContainer( "dskew_available",  "DskewAvailable", Me )
        Me._BitFields.Add(dskew_available.JsonName, dskew_available)
        Me.eeprom_complete = New BitFieldContainer( "eeprom_complete",  "EepromComplete", Me )
        Me._BitFields.Add(eeprom_complete.JsonName, eeprom_complete)
        Me.eeprom_fault = New BitFieldContainer( "eeprom_fault",  "EepromFault", Me )
        Me._BitFields.Add(eeprom_fault.JsonName, eeprom_fault)
        Me.iuts0_invalid = New BitFieldContainer( "iuts0_invalid",  "Iuts0Invalid", Me )
        Me._BitFields.Add(iuts0_invalid.JsonName, iuts0_invalid)
        Me.iuts0_valid = New BitFieldContainer( "iuts0_valid",  "Iuts0Valid", Me )
        Me._BitFields.Add(iuts0_valid.JsonName, iuts0_valid)
        Me.iuts1_invalid = New BitFieldContainer( "iuts1_invalid",  "Iuts1Invalid", Me )
        Me._BitFields.Add(iuts1_invalid.JsonName, iuts1_invalid)
        Me.iuts1_valid = New BitFieldContainer( "iuts1_valid",  "Iuts1Valid", Me )
        Me._BitFields.Add(iuts1_valid.JsonName, iuts1_valid)
        Me.pps0_event = New BitFieldContainer( "pps0_event",  "Pps0Event", Me )
        Me._BitFields.Add(pps0_event.JsonName, pps0_event)
        Me.pps1_event = New BitFieldContainer( "pps1_event",  "Pps1Event", Me )
        Me._BitFields.Add(pps1_event.JsonName, pps1_event)
        ' From here to refbb_valid the four-line block repeats per reference. For example,
        ' refa_fault is stored under "RefaFault" and refaa_fault under "RefaaFault", so the
        ' doubled letter is the only thing that tells the two keys apart.
        Me.refa_fault = New BitFieldContainer( "refa_fault",  "RefaFault", Me )
        Me._BitFields.Add(refa_fault.JsonName, refa_fault)
        Me.refa_pps_error = New BitFieldContainer( "refa_pps_error",  "RefaPpsError", Me )
        Me._BitFields.Add(refa_pps_error.JsonName, refa_pps_error)
        Me.refa_unfault = New BitFieldContainer( "refa_unfault",  "RefaUnfault", Me )
        Me._BitFields.Add(refa_unfault.JsonName, refa_unfault)
        Me.refa_valid = New BitFieldContainer( "refa_valid",  "RefaValid", Me )
        Me._BitFields.Add(refa_valid.JsonName, refa_valid)
        Me.refaa_fault = New BitFieldContainer( "refaa_fault",  "RefaaFault", Me )
        Me._BitFields.Add(refaa_fault.JsonName, refaa_fault)
        Me.refaa_pps_error = New BitFieldContainer( "refaa_pps_error",  "RefaaPpsError", Me )
        Me._BitFields.Add(refaa_pps_error.JsonName, refaa_pps_error)
        Me.refaa_unfault = New BitFieldContainer( "refaa_unfault",  "RefaaUnfault", Me )
        Me._BitFields.Add(refaa_unfault.JsonName, refaa_unfault)
        Me.refaa_valid = New BitFieldContainer( "refaa_valid",  "RefaaValid", Me )
        Me._BitFields.Add(refaa_valid.JsonName, refaa_valid)
        Me.refaux0_fault = New BitFieldContainer( "refaux0_fault",  "Refaux0Fault", Me )
        Me._BitFields.Add(refaux0_fault.JsonName, refaux0_fault)
        Me.refaux0_pps_error = New BitFieldContainer( "refaux0_pps_error",  "Refaux0PpsError", Me )
        Me._BitFields.Add(refaux0_pps_error.JsonName, refaux0_pps_error)
        Me.refaux0_unfault = New BitFieldContainer( "refaux0_unfault",  "Refaux0Unfault", Me )
        Me._BitFields.Add(refaux0_unfault.JsonName, refaux0_unfault)
        Me.refaux0_valid = New BitFieldContainer( "refaux0_valid",  "Refaux0Valid", Me )
        Me._BitFields.Add(refaux0_valid.JsonName, refaux0_valid)
        Me.refaux1_fault = New BitFieldContainer( "refaux1_fault",  "Refaux1Fault", Me )
        Me._BitFields.Add(refaux1_fault.JsonName, refaux1_fault)
        Me.refaux1_pps_error = New BitFieldContainer( "refaux1_pps_error",  "Refaux1PpsError", Me )
        Me._BitFields.Add(refaux1_pps_error.JsonName, refaux1_pps_error)
        Me.refaux1_unfault = New BitFieldContainer( "refaux1_unfault",  "Refaux1Unfault", Me )
        Me._BitFields.Add(refaux1_unfault.JsonName, refaux1_unfault)
        Me.refaux1_valid = New BitFieldContainer( "refaux1_valid",  "Refaux1Valid", Me )
        Me._BitFields.Add(refaux1_valid.JsonName, refaux1_valid)
        Me.refaux2_fault = New BitFieldContainer( "refaux2_fault",  "Refaux2Fault", Me )
        Me._BitFields.Add(refaux2_fault.JsonName, refaux2_fault)
        Me.refaux2_pps_error = New BitFieldContainer( "refaux2_pps_error",  "Refaux2PpsError", Me )
        Me._BitFields.Add(refaux2_pps_error.JsonName, refaux2_pps_error)
        Me.refaux2_unfault = New BitFieldContainer( "refaux2_unfault",  "Refaux2Unfault", Me )
        Me._BitFields.Add(refaux2_unfault.JsonName, refaux2_unfault)
        Me.refaux2_valid = New BitFieldContainer( "refaux2_valid",  "Refaux2Valid", Me )
        Me._BitFields.Add(refaux2_valid.JsonName, refaux2_valid)
        Me.refaux3_fault = New BitFieldContainer( "refaux3_fault",  "Refaux3Fault", Me )
        Me._BitFields.Add(refaux3_fault.JsonName, refaux3_fault)
        Me.refaux3_pps_error = New BitFieldContainer( "refaux3_pps_error",  "Refaux3PpsError", Me )
        Me._BitFields.Add(refaux3_pps_error.JsonName, refaux3_pps_error)
        Me.refaux3_unfault = New BitFieldContainer( "refaux3_unfault",  "Refaux3Unfault", Me )
        Me._BitFields.Add(refaux3_unfault.JsonName, refaux3_unfault)
        Me.refaux3_valid = New BitFieldContainer( "refaux3_valid",  "Refaux3Valid", Me )
        Me._BitFields.Add(refaux3_valid.JsonName, refaux3_valid)
        Me.refb_fault = New BitFieldContainer( "refb_fault",  "RefbFault", Me )
        Me._BitFields.Add(refb_fault.JsonName, refb_fault)
        Me.refb_pps_error = New BitFieldContainer( "refb_pps_error",  "RefbPpsError", Me )
        Me._BitFields.Add(refb_pps_error.JsonName, refb_pps_error)
        Me.refb_unfault = New BitFieldContainer( "refb_unfault",  "RefbUnfault", Me )
        Me._BitFields.Add(refb_unfault.JsonName, refb_unfault)
        Me.refb_valid = New BitFieldContainer( "refb_valid",  "RefbValid", Me )
        Me._BitFields.Add(refb_valid.JsonName, refb_valid)
        Me.refbb_fault = New BitFieldContainer( "refbb_fault",  "RefbbFault", Me )
        Me._BitFields.Add(refbb_fault.JsonName, refbb_fault)
        Me.refbb_pps_error = New BitFieldContainer( "refbb_pps_error",  "RefbbPpsError", Me )
        Me._BitFields.Add(refbb_pps_error.JsonName, refbb_pps_error)
        Me.refbb_unfault = New BitFieldContainer( "refbb_unfault",  "RefbbUnfault", Me )
        Me._BitFields.Add(refbb_unfault.JsonName, refbb_unfault)
        Me.refbb_valid = New BitFieldContainer( "refbb_valid",  "RefbbValid", Me )
        Me._BitFields.Add(refbb_valid.JsonName, refbb_valid)
        ' The remaining single flags use JSON names built from their snake names by capitalising
        ' each word and dropping underscores, for example skew_limit_exceeded becomes
        ' "SkewLimitExceeded".
        Me.skew_limit_exceeded = New BitFieldContainer( "skew_limit_exceeded",  "SkewLimitExceeded", Me )
        Me._BitFields.Add(skew_limit_exceeded.JsonName, skew_limit_exceeded)
        Me.skew_update = New BitFieldContainer( "skew_update",  "SkewUpdate", Me )
        Me._BitFields.Add(skew_update.JsonName, skew_update)
        Me.sysclk_cal_end = New BitFieldContainer( "sysclk_cal_end",  "SysclkCalEnd", Me )
        Me._BitFields.Add(sysclk_cal_end.JsonName, sysclk_cal_end)
        Me.sysclk_cal_start = New BitFieldContainer( "sysclk_cal_start",  "SysclkCalStart", Me )
        Me._BitFields.Add(sysclk_cal_start.JsonName, sysclk_cal_start)
        Me.sysclk_lock = New BitFieldContainer( "sysclk_lock",  "SysclkLock", Me )
        Me._BitFields.Add(sysclk_lock.JsonName, sysclk_lock)
        Me.sysclk_stable = New BitFieldContainer( "sysclk_stable",  "SysclkStable", Me )
        Me._BitFields.Add(sysclk_stable.JsonName, sysclk_stable)
        Me.sysclk_unlock = New BitFieldContainer( "sysclk_unlock",  "SysclkUnlock", Me )
        Me._BitFields.Add(sysclk_unlock.JsonName, sysclk_unlock)
        Me.temperature_warning = New BitFieldContainer( "temperature_warning",  "TemperatureWarning", Me )
        Me._BitFields.Add(temperature_warning.JsonName, temperature_warning)
        Me.timestamp0_event = New BitFieldContainer( "timestamp0_event",  "Timestamp0Event", Me )
        Me._BitFields.Add(timestamp0_event.JsonName, timestamp0_event)
        Me.timestamp1_event = New BitFieldContainer( "timestamp1_event",  "Timestamp1Event", Me )
        Me._BitFields.Add(timestamp1_event.JsonName, timestamp1_event)
        Me.uts_available = New BitFieldContainer( "uts_available",  "UtsAvailable", Me )
        Me._BitFields.Add(uts_available.JsonName, uts_available)
        Me.uts_error = New BitFieldContainer( "uts_error",  "UtsError", Me )
        Me._BitFields.Add(uts_error.JsonName, uts_error)
        Me.uts_update = New BitFieldContainer( "uts_update",  "UtsUpdate", Me )
        Me._BitFields.Add(uts_update.JsonName, uts_update)
        Me.watchdog = New BitFieldContainer( "watchdog",  "Watchdog", Me )
        Me._BitFields.Add(watchdog.JsonName, watchdog)
        ' The clear_reg fields follow the same rule, so irq_pll0_clear_reg is keyed
        ' "IrqPll0ClearReg" and wd_clear_reg is keyed "WdClearReg".
        Me.irq_all_clear_reg = New BitFieldContainer( "irq_all_clear_reg",  "IrqAllClearReg", Me )
        Me._BitFields.Add(irq_all_clear_reg.JsonName, irq_all_clear_reg)
        Me.irq_common_clear_reg = New BitFieldContainer( "irq_common_clear_reg",  "IrqCommonClearReg", Me )
        Me._BitFields.Add(irq_common_clear_reg.JsonName, irq_common_clear_reg)
        Me.irq_pll0_clear_reg = New BitFieldContainer( "irq_pll0_clear_reg",  "IrqPll0ClearReg", Me )
        Me._BitFields.Add(irq_pll0_clear_reg.JsonName, irq_pll0_clear_reg)
        Me.irq_pll1_clear_reg = New BitFieldContainer( "irq_pll1_clear_reg",  "IrqPll1ClearReg", Me )
        Me._BitFields.Add(irq_pll1_clear_reg.JsonName, irq_pll1_clear_reg)
        Me.wd_clear_reg = New BitFieldContainer( "wd_clear_reg",  "WdClearReg", Me )
        Me._BitFields.Add(wd_clear_reg.JsonName, wd_clear_reg)
        ' Both channel elements share the name "channel" and the JSON name "Channel" and differ
        ' only in the index string, "0" or "1", passed to their base constructor. Each gets Me as
        ' parent, like the bit fields.
        Me._channel = {New irqs_clear_channelContainer( "channel", "Channel", "0", Me),New irqs_clear_channelContainer( "channel", "Channel", "1", Me)}
        ' The array goes in under the literal "Channel", which matches the children's JSON name.
        ' Lookups through _Arrays and calls to channel() both return objects from this one array.
        Me._Arrays.Add("Channel",Me._channel)
        ' SyncExists is the last step, after all bit fields and both channels are registered on
        ' this node. Any child added after this call would be added after it has already run.
        Me.SyncExists()
    End Sub
    ''' <summary>
    ''' Returns the channel at the given position in _channel. Valid indexes are 0 and 1, so
    ''' channel(1) gives the container built with index "1". Any value of 2 or more raises
    ''' IndexOutOfRangeException, because the array has exactly two elements.
    ''' </summary>
    Public Function channel(ByVal index As UInt16) As irqs_clear_channelContainer
        ' The UInt16 index is used as the array position directly. No range check is made here, so
        ' an out-of-range index surfaces as the array's own exception rather than a null result.
        Return _channel(index)
    End Function

End Class
