''' <summary>
''' Interrupt-mask register group, with one BitFieldContainer per mask bit and two per-channel
''' sub-groups. The constructor creates and registers the bit fields in the same alphabetical order
''' as they are declared.
''' </summary>
Public Class irqs_maskContainer
    Inherits hierarchyContainer
    
    ''' <summary>
    ''' Each public bit field below is also held in _BitFields under its JSON name. Assigning a
    ''' different object to one of these fields later does not change what _BitFields holds, so the
    ''' field and the registered entry would no longer match.
    ''' </summary>
    Public aux_dpll_fault As BitFieldContainer
    
    ''' <summary>
    ''' Together with aux_dpll_fault above, the aux_dpll_ fields form a block of four with the
    ''' suffixes fault, lock, unfault and unlock. They are also the first four keys the constructor
    ''' registers.
    ''' </summary>
    Public aux_dpll_lock As BitFieldContainer
    
    Public aux_dpll_unfault As BitFieldContainer
    
    Public aux_dpll_unlock As BitFieldContainer
    
    ''' <summary>
    ''' Start of the thirteen dclk_ fields. invalid and valid each come as a pair numbered 0 and 1.
    ''' tod_error, tod_slew_end and tod_slew_start sit between secondary and unlock because the
    ''' order follows the full name.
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
    ''' dskew_available stands alone between the dclk_ and eeprom_ blocks, and its key in _BitFields
    ''' is DskewAvailable. It is declared here, away from the skew_ fields further down, because its
    ''' name begins with d.
    ''' </summary>
    Public dskew_available As BitFieldContainer
    
    Public eeprom_complete As BitFieldContainer
    
    Public eeprom_fault As BitFieldContainer
    
    ''' <summary>
    ''' The iuts0_ and iuts1_ pairs each hold an invalid and a valid field. pps0_event and
    ''' pps1_event below use the same 0 and 1 numbering, and the digit stays in the JSON name, as in
    ''' Iuts0Invalid or Pps1Event.
    ''' </summary>
    Public iuts0_invalid As BitFieldContainer
    
    Public iuts0_valid As BitFieldContainer
    
    Public iuts1_invalid As BitFieldContainer
    
    Public iuts1_valid As BitFieldContainer
    
    Public pps0_event As BitFieldContainer
    
    Public pps1_event As BitFieldContainer
    
    ''' <summary>
    ''' First of eight reference blocks: refa, refaa, refaux0 to refaux3, refb and refbb. Each block
    ''' has the same four suffixes, fault, pps_error, unfault and valid, giving 32 fields. refa_
    ''' sorts before refaa because the underscore character comes before a lowercase letter, and the
    ''' constructor registers the blocks in this same sequence.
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
    ''' The four refaux blocks differ only by the digit 0 to 3 in every name and key. For example,
    ''' refaux2_pps_error is registered as Refaux2PpsError.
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
    ''' skew_limit_exceeded and skew_update are the only fields with the skew_ prefix.
    ''' </summary>
    Public skew_limit_exceeded As BitFieldContainer
    
    Public skew_update As BitFieldContainer
    
    ''' <summary>
    ''' Five sysclk_ fields follow: cal_end, cal_start, lock, stable and unlock. cal_end comes
    ''' before cal_start because end sorts before start.
    ''' </summary>
    Public sysclk_cal_end As BitFieldContainer
    
    Public sysclk_cal_start As BitFieldContainer
    
    Public sysclk_lock As BitFieldContainer
    
    Public sysclk_stable As BitFieldContainer
    
    Public sysclk_unlock As BitFieldContainer
    
    ''' <summary>
    ''' temperature_warning has no sibling fields, and its key is TemperatureWarning.
    ''' </summary>
    Public temperature_warning As BitFieldContainer
    
    ''' <summary>
    ''' timestamp0_event and timestamp1_event are another 0 and 1 pair, registered as
    ''' Timestamp0Event and Timestamp1Event.
    ''' </summary>
    Public timestamp0_event As BitFieldContainer
    
    Public timestamp1_event As BitFieldContainer
    
    ''' <summary>
    ''' Three uts_ fields, available, error and update, kept separate from the iuts0_ and iuts1_
    ''' fields above by their different prefix.
    ''' </summary>
    Public uts_available As BitFieldContainer
    
    Public uts_error As BitFieldContainer
    
    Public uts_update As BitFieldContainer
    
    ''' <summary>
    ''' Last of the 72 bit fields declared in this class, and the last one registered before the
    ''' channel array is built.
    ''' </summary>
    Public watchdog As BitFieldContainer
    
    ''' <summary>
    ''' Filled in the constructor with exactly two elements. Reading it directly or through
    ''' channel(index) reaches the same instances.
    ''' </summary>
    Public _channel() As irqs_mask_channelContainer
    
    ''' <summary>
    ''' name, jsonName, index and parent go straight to the base constructor along with a fixed
    ''' False. This class does not keep them itself.
    ''' </summary>
    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        ' _BitFields and _Arrays are not declared in this class, so they come from
        ' hierarchyContainer. They must already exist when this call returns, since every
        ' statement below adds to one of them. Visual Basic also requires this base call to be the
        ' first statement of the constructor.
        MyBase.New(name, jsonName, index, parent, False)
        ' The first argument repeats the field's own name. The second, in Pascal case, is the JSON
        ' name that becomes the key in _BitFields, so renaming it changes the lookup key.
        Me.aux_dpll_fault = New BitFieldContainer("aux_dpll_fault", "AuxDpllFault", Me)
        ' Each field is assigned before it is registered because Add reads JsonName from the new
        ' object. Swapping the two lines would dereference Nothing and throw
        ' NullReferenceException.
        Me._BitFields.Add(Me.aux_dpll_fault.JsonName, Me.aux_dpll_fault)
        ' The remaining fields repeat the same two steps in declaration order, so this constructor
        ' adds 72 entries to _BitFields. Each JSON name is the field name with every
        ' underscore-separated word capitalised and the underscores dropped. For example,
        ' dclk_tod_slew_end gives DclkTodSlewEnd, and iuts0_invalid gives Iuts0Invalid, with the
        ' digit kept inside its word.
        Me.aux_dpll_lock = New BitFieldContainer("aux_dpll_lock", "AuxDpllLock", Me)
        Me._BitFields.Add(Me.aux_dpll_lock.JsonName, Me.aux_dpll_lock)
        Me.aux_dpll_unfault = New BitFieldContainer("aux_dpll_unfault", "AuxDpllUnfault", Me)
        Me._BitFields.Add(Me.aux_dpll_unfault.JsonName, Me.aux_dpll_unfault)
        Me.aux_dpll_unlock = New BitFieldContainer("aux_dpll_unlock", "AuxDpllUnlock", Me)
        Me._BitFields.Add(Me.aux_dpll_unlock.JsonName, Me.aux_dpll_unlock)
        ' Each new BitFieldContainer receives Me as its parent while this constructor is still
        ' running. At that moment, the fields further down are still Nothing and SyncExists has
        ' not yet run.
        Me.dclk_deactivate = New BitFieldContainer("dclk_deactivate", "DclkDeactivate", Me)
        Me._BitFields.Add(Me.dclk_deactivate.JsonName, Me.dclk_deactivate)
        Me.dclk_invalid0 = New BitFieldContainer("dclk_invalid0", "DclkInvalid0", Me)
        Me._BitFields.Add(Me.dclk_invalid0.JsonName, Me.dclk_invalid0)
        Me.dclk_invalid1 = New BitFieldContainer("dclk_invalid1", "DclkInvalid1", Me)
        Me._BitFields.Add(Me.dclk_invalid1.JsonName, Me.dclk_invalid1)
        Me.dclk_lock = New BitFieldContainer("dclk_lock", "DclkLock", Me)
        Me._BitFields.Add(Me.dclk_lock.JsonName, Me.dclk_lock)
        Me.dclk_primary = New BitFieldContainer("dclk_primary", "DclkPrimary", Me)
        Me._BitFields.Add(Me.dclk_primary.JsonName, Me.dclk_primary)
        Me.dclk_ready = New BitFieldContainer("dclk_ready", "DclkReady", Me)
        Me._BitFields.Add(Me.dclk_ready.JsonName, Me.dclk_ready)
        Me.dclk_secondary = New BitFieldContainer("dclk_secondary", "DclkSecondary", Me)
        Me._BitFields.Add(Me.dclk_secondary.JsonName, Me.dclk_secondary)
        ' The three dclk_tod_ fields are registered between dclk_secondary and dclk_unlock,
        ' matching the order in which they are declared.
        Me.dclk_tod_error = New BitFieldContainer("dclk_tod_error", "DclkTodError", Me)
        Me._BitFields.Add(Me.dclk_tod_error.JsonName, Me.dclk_tod_error)
        Me.dclk_tod_slew_end = New BitFieldContainer("dclk_tod_slew_end", "DclkTodSlewEnd", Me)
        Me._BitFields.Add(Me.dclk_tod_slew_end.JsonName, Me.dclk_tod_slew_end)
        Me.dclk_tod_slew_start = New BitFieldContainer("dclk_tod_slew_start", "DclkTodSlewStart", Me)
        Me._BitFields.Add(Me.dclk_tod_slew_start.JsonName, Me.dclk_tod_slew_start)
        Me.dclk_unlock = New BitFieldContainer("dclk_unlock", "DclkUnlock", Me)
        Me._BitFields.Add(Me.dclk_unlock.JsonName, Me.dclk_unlock)
        Me.dclk_valid0 = New BitFieldContainer("dclk_valid0", "DclkValid0", Me)
        Me._BitFields.Add(Me.dclk_valid0.JsonName, Me.dclk_valid0)
        Me.dclk_valid1 = New BitFieldContainer("dclk_valid1", "DclkValid1", Me)
        Me._BitFields.Add(Me.dclk_valid1.JsonName, Me.dclk_valid1)
        Me.dskew_available = New BitFieldContainer("dskew_available", "DskewAvailable", Me)
        Me._BitFields.Add(Me.dskew_available.JsonName, Me.dskew_available)
        ' Every key passed to Add in this constructor differs from the others, so each field can
        ' be found under its own JSON name in _BitFields.
        Me.eeprom_complete = New BitFieldContainer("eeprom_complete", "EepromComplete", Me)
        Me._BitFields.Add(Me.eeprom_complete.JsonName, Me.eeprom_complete)
        Me.eeprom_fault = New BitFieldContainer("eeprom_fault", "EepromFault", Me)
        Me._BitFields.Add(Me.eeprom_fault.JsonName, Me.eeprom_fault)
        Me.iuts0_invalid = New BitFieldContainer("iuts0_invalid", "Iuts0Invalid", Me)
        Me._BitFields.Add(Me.iuts0_invalid.JsonName, Me.iuts0_invalid)
        Me.iuts0_valid = New BitFieldContainer("iuts0_valid", "Iuts0Valid", Me)
        Me._BitFields.Add(Me.iuts0_valid.JsonName, Me.iuts0_valid)
        Me.iuts1_invalid = New BitFieldContainer("iuts1_invalid", "Iuts1Invalid", Me)
        Me._BitFields.Add(Me.iuts1_invalid.JsonName, Me.iuts1_invalid)
        Me.iuts1_valid = New BitFieldContainer("iuts1_valid", "Iuts1Valid", Me)
        Me._BitFields.Add(Me.iuts1_valid.JsonName, Me.iuts1_valid)
        Me.pps0_event = New BitFieldContainer("pps0_event", "Pps0Event", Me)
        Me._BitFields.Add(Me.pps0_event.JsonName, Me.pps0_event)
        Me.pps1_event = New BitFieldContainer("pps1_event", "Pps1Event", Me)
        Me._BitFields.Add(Me.pps1_event.JsonName, Me.pps1_event)
        ' The 32 reference fields are registered block by block, eight statements per block,
        ' always in the order fault, pps_error, unfault, valid, which matches the declarations.
        Me.refa_fault = New BitFieldContainer("refa_fault", "RefaFault", Me)
        Me._BitFields.Add(Me.refa_fault.JsonName, Me.refa_fault)
        Me.refa_pps_error = New BitFieldContainer("refa_pps_error", "RefaPpsError", Me)
        Me._BitFields.Add(Me.refa_pps_error.JsonName, Me.refa_pps_error)
        Me.refa_unfault = New BitFieldContainer("refa_unfault", "RefaUnfault", Me)
        Me._BitFields.Add(Me.refa_unfault.JsonName, Me.refa_unfault)
        Me.refa_valid = New BitFieldContainer("refa_valid", "RefaValid", Me)
        Me._BitFields.Add(Me.refa_valid.JsonName, Me.refa_valid)
        Me.refaa_fault = New BitFieldContainer("refaa_fault", "RefaaFault", Me)
        Me._BitFields.Add(Me.refaa_fault.JsonName, Me.refaa_fault)
        Me.refaa_pps_error = New BitFieldContainer("refaa_pps_error", "RefaaPpsError", Me)
        Me._BitFields.Add(Me.refaa_pps_error.JsonName, Me.refaa_pps_error)
        Me.refaa_unfault = New BitFieldContainer("refaa_unfault", "RefaaUnfault", Me)
        Me._BitFields.Add(Me.refaa_unfault.JsonName, Me.refaa_unfault)
        Me.refaa_valid = New BitFieldContainer("refaa_valid", "RefaaValid", Me)
        Me._BitFields.Add(Me.refaa_valid.JsonName, Me.refaa_valid)
        ' From here to the refaux3 block, the keys change only in the digit after Refaux, so a
        ' mistyped digit would silently file a field under another block's key.
        Me.refaux0_fault = New BitFieldContainer("refaux0_fault", "Refaux0Fault", Me)
        Me._BitFields.Add(Me.refaux0_fault.JsonName, Me.refaux0_fault)
        Me.refaux0_pps_error = New BitFieldContainer("refaux0_pps_error", "Refaux0PpsError", Me)
        Me._BitFields.Add(Me.refaux0_pps_error.JsonName, Me.refaux0_pps_error)
        Me.refaux0_unfault = New BitFieldContainer("refaux0_unfault", "Refaux0Unfault", Me)
        Me._BitFields.Add(Me.refaux0_unfault.JsonName, Me.refaux0_unfault)
        Me.refaux0_valid = New BitFieldContainer("refaux0_valid", "Refaux0Valid", Me)
        Me._BitFields.Add(Me.refaux0_valid.JsonName, Me.refaux0_valid)
        Me.refaux1_fault = New BitFieldContainer("refaux1_fault", "Refaux1Fault", Me)
        Me._BitFields.Add(Me.refaux1_fault.JsonName, Me.refaux1_fault)
        Me.refaux1_pps_error = New BitFieldContainer("refaux1_pps_error", "Refaux1PpsError", Me)
        Me._BitFields.Add(Me.refaux1_pps_error.JsonName, Me.refaux1_pps_error)
        Me.refaux1_unfault = New BitFieldContainer("refaux1_unfault", "Refaux1Unfault", Me)
        Me._BitFields.Add(Me.refaux1_unfault.JsonName, Me.refaux1_unfault)
        Me.refaux1_valid = New BitFieldContainer("refaux1_valid", "Refaux1Valid", Me)
        Me._BitFields.Add(Me.refaux1_valid.JsonName, Me.refaux1_valid)
        Me.refaux2_fault = New BitFieldContainer("refaux2_fault", "Refaux2Fault", Me)
        Me._BitFields.Add(Me.refaux2_fault.JsonName, Me.refaux2_fault)
        Me.refaux2_pps_error = New BitFieldContainer("refaux2_pps_error", "Refaux2PpsError", Me)
        Me._BitFields.Add(Me.refaux2_pps_error.JsonName, Me.refaux2_pps_error)
        Me.refaux2_unfault = New BitFieldContainer("refaux2_unfault", "Refaux2Unfault", Me)
        Me._BitFields.Add(Me.refaux2_unfault.JsonName, Me.refaux2_unfault)
        Me.refaux2_valid = New BitFieldContainer("refaux2_valid", "Refaux2Valid", Me)
        Me._BitFields.Add(Me.refaux2_valid.JsonName, Me.refaux2_valid)
        Me.refaux3_fault = New BitFieldContainer("refaux3_fault", "Refaux3Fault", Me)
        Me._BitFields.Add(Me.refaux3_fault.JsonName, Me.refaux3_fault)
        Me.refaux3_pps_error = New BitFieldContainer("refaux3_pps_error", "Refaux3PpsError", Me)
        Me._BitFields.Add(Me.refaux3_pps_error.JsonName, Me.refaux3_pps_error)
        Me.refaux3_unfault = New BitFieldContainer("refaux3_unfault", "Refaux3Unfault", Me)
        Me._BitFields.Add(Me.refaux3_unfault.JsonName, Me.refaux3_unfault)
        Me.refaux3_valid = New BitFieldContainer("refaux3_valid", "Refaux3Valid", Me)
        Me._BitFields.Add(Me.refaux3_valid.JsonName, Me.refaux3_valid)
        Me.refb_fault = New BitFieldContainer("refb_fault", "RefbFault", Me)
        Me._BitFields.Add(Me.refb_fault.JsonName, Me.refb_fault)
        Me.refb_pps_error = New BitFieldContainer("refb_pps_error", "RefbPpsError", Me)
        Me._BitFields.Add(Me.refb_pps_error.JsonName, Me.refb_pps_error)
        Me.refb_unfault = New BitFieldContainer("refb_unfault", "RefbUnfault", Me)
        Me._BitFields.Add(Me.refb_unfault.JsonName, Me.refb_unfault)
        Me.refb_valid = New BitFieldContainer("refb_valid", "RefbValid", Me)
        Me._BitFields.Add(Me.refb_valid.JsonName, Me.refb_valid)
        Me.refbb_fault = New BitFieldContainer("refbb_fault", "RefbbFault", Me)
        Me._BitFields.Add(Me.refbb_fault.JsonName, Me.refbb_fault)
        Me.refbb_pps_error = New BitFieldContainer("refbb_pps_error", "RefbbPpsError", Me)
        Me._BitFields.Add(Me.refbb_pps_error.JsonName, Me.refbb_pps_error)
        Me.refbb_unfault = New BitFieldContainer("refbb_unfault", "RefbbUnfault", Me)
        Me._BitFields.Add(Me.refbb_unfault.JsonName, Me.refbb_unfault)
        Me.refbb_valid = New BitFieldContainer("refbb_valid", "RefbbValid", Me)
        Me._BitFields.Add(Me.refbb_valid.JsonName, Me.refbb_valid)
        ' After the reference blocks, registration resumes with the skew_, sysclk_, temperature,
        ' timestamp and uts_ fields, still in declaration order.
        Me.skew_limit_exceeded = New BitFieldContainer("skew_limit_exceeded", "SkewLimitExceeded", Me)
        Me._BitFields.Add(Me.skew_limit_exceeded.JsonName, Me.skew_limit_exceeded)
        Me.skew_update = New BitFieldContainer("skew_update", "SkewUpdate", Me)
        Me._BitFields.Add(Me.skew_update.JsonName, Me.skew_update)
        Me.sysclk_cal_end = New BitFieldContainer("sysclk_cal_end", "SysclkCalEnd", Me)
        Me._BitFields.Add(Me.sysclk_cal_end.JsonName, Me.sysclk_cal_end)
        Me.sysclk_cal_start = New BitFieldContainer("sysclk_cal_start", "SysclkCalStart", Me)
        Me._BitFields.Add(Me.sysclk_cal_start.JsonName, Me.sysclk_cal_start)
        ' The sysclk_ registrations keep cal_end before cal_start, as in the declarations, so both
        ' orders stay aligned.
        Me.sysclk_lock = New BitFieldContainer("sysclk_lock", "SysclkLock", Me)
        Me._BitFields.Add(Me.sysclk_lock.JsonName, Me.sysclk_lock)
        Me.sysclk_stable = New BitFieldContainer("sysclk_stable", "SysclkStable", Me)
        Me._BitFields.Add(Me.sysclk_stable.JsonName, Me.sysclk_stable)
        Me.sysclk_unlock = New BitFieldContainer("sysclk_unlock", "SysclkUnlock", Me)
        Me._BitFields.Add(Me.sysclk_unlock.JsonName, Me.sysclk_unlock)
        Me.temperature_warning = New BitFieldContainer("temperature_warning", "TemperatureWarning", Me)
        Me._BitFields.Add(Me.temperature_warning.JsonName, Me.temperature_warning)
        Me.timestamp0_event = New BitFieldContainer("timestamp0_event", "Timestamp0Event", Me)
        Me._BitFields.Add(Me.timestamp0_event.JsonName, Me.timestamp0_event)
        Me.timestamp1_event = New BitFieldContainer("timestamp1_event", "Timestamp1Event", Me)
        Me._BitFields.Add(Me.timestamp1_event.JsonName, Me.timestamp1_event)
        Me.uts_available = New BitFieldContainer("uts_available", "UtsAvailable", Me)
        Me._BitFields.Add(Me.uts_available.JsonName, Me.uts_available)
        Me.uts_error = New BitFieldContainer("uts_error", "UtsError", Me)
        Me._BitFields.Add(Me.uts_error.JsonName, Me.uts_error)
        Me.uts_update = New BitFieldContainer("uts_update", "UtsUpdate", Me)
        Me._BitFields.Add(Me.uts_update.JsonName, Me.uts_update)
        ' watchdog is the final bit field. After the next statement, all 72 entries this
        ' constructor adds to _BitFields are present, and only then is the channel array created.
        Me.watchdog = New BitFieldContainer("watchdog", "Watchdog", Me)
        Me._BitFields.Add(Me.watchdog.JsonName, Me.watchdog)
        ' The upper bound 1 gives a two-element array, indices 0 and 1. Both elements share the
        ' name "channel" and the JSON name "Channel", so the index string passed in, "0" or "1",
        ' is the only thing that tells them apart.
        Me._channel = New irqs_mask_channelContainer(1) {New irqs_mask_channelContainer("channel", "Channel", "0", Me), New irqs_mask_channelContainer("channel", "Channel", "1", Me)}
        ' The key "Channel" matches the JSON name given to each element of the array.
        Me._Arrays.Add("Channel", Me._channel)
        ' Called only after every bit field and the channel array are registered, so it sees the
        ' complete set. A field added later must be registered above this call.
        Me.SyncExists()
    End Sub
    
    ''' <summary>
    ''' Indexes the array with no range check, so an index above 1 throws IndexOutOfRangeException.
    ''' UInt16 rules out a negative index. The result is the same element held in _channel.
    ''' </summary>
    Public Function channel(ByVal index As UInt16) As irqs_mask_channelContainer
        ' The UInt16 argument widens to an array index without loss, so values from 2 to 65535
        ' reach the array and throw. If code replaces the public _channel array, this function
        ' reads the new array, while _Arrays was given the original array at construction and is
        ' not updated here.
        Return Me._channel(index)
    End Function
End Class
