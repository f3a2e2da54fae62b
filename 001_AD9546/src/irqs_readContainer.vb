Option Strict Off
Option Explicit On
Imports System
Imports System.Collections.ObjectModel
Imports DortaTor.Memory


''' <summary>
''' Read side of the interrupt registers: one bit field per event flag, plus two per-channel groups.
''' Fields are declared and created in the same alphabetical order, so a missing create/Add pair in
''' New shows up as a break in that order.
''' </summary>
Public Class irqs_readContainer
    Inherits hierarchyContainer

    'Bitfields
    Public aux_dpll_fault As BitFieldContainer
    ''' <summary>
    ''' These fields are assigned only in New, where each one is also added to _BitFields under its
    ''' JsonName. Assigning one of them later does not call Add, so _BitFields keeps whatever New
    ''' put there and the field and the collection can then disagree.
    ''' </summary>
    Public aux_dpll_lock As BitFieldContainer
    Public aux_dpll_unfault As BitFieldContainer
    Public aux_dpll_unlock As BitFieldContainer
    ''' <summary>
    ''' Thirteen dclk flags run from here to dclk_valid1. Because the order is alphabetical,
    ''' invalid0/invalid1 and valid0/valid1 are not next to each other. Keep that order when adding
    ''' a flag so the check described in the class summary still works.
    ''' </summary>
    Public dclk_deactivate As BitFieldContainer
    Public dclk_invalid0 As BitFieldContainer
    Public dclk_invalid1 As BitFieldContainer
    Public dclk_lock As BitFieldContainer
    Public dclk_primary As BitFieldContainer
    Public dclk_ready As BitFieldContainer
    Public dclk_secondary As BitFieldContainer
    ''' <summary>
    ''' The slew end flag is declared before the slew start flag because "end" sorts before "start".
    ''' The order follows the spelling of the names, not the order in which events happen.
    ''' </summary>
    Public dclk_tod_error As BitFieldContainer
    Public dclk_tod_slew_end As BitFieldContainer
    Public dclk_tod_slew_start As BitFieldContainer
    Public dclk_unlock As BitFieldContainer
    Public dclk_valid0 As BitFieldContainer
    Public dclk_valid1 As BitFieldContainer
    Public dskew_available As BitFieldContainer
    ''' <summary>
    ''' The eeprom pair, like the aux_dpll group, is a fault flag next to a completion or recovery
    ''' flag. Each one is a separate BitFieldContainer with its own key, so reading one never reads
    ''' the other.
    ''' </summary>
    Public eeprom_complete As BitFieldContainer
    Public eeprom_fault As BitFieldContainer
    ''' <summary>
    ''' The numbered pairs iuts0/iuts1, pps0/pps1 and timestamp0/timestamp1 are separate scalar
    ''' fields, unlike _channel. They have no index accessor, and adding a third instance means a
    ''' new field plus a create/Add pair rather than another array element.
    ''' </summary>
    Public iuts0_invalid As BitFieldContainer
    Public iuts0_valid As BitFieldContainer
    Public iuts1_invalid As BitFieldContainer
    Public iuts1_valid As BitFieldContainer
    Public pps0_event As BitFieldContainer
    Public pps1_event As BitFieldContainer
    ''' <summary>
    ''' Every reference input from refa through refbb carries the same four flags: fault, pps_error,
    ''' unfault and valid. Adding an input here means four declarations and four create/Add pairs in
    ''' New.
    ''' </summary>
    Public refa_fault As BitFieldContainer
    Public refa_pps_error As BitFieldContainer
    Public refa_unfault As BitFieldContainer
    Public refa_valid As BitFieldContainer
    ''' <summary>
    ''' Alphabetical sorting puts refaa between refa and refaux0, and refb after refaux3. Inputs
    ''' with the same first letter are therefore not kept together, and a new input must be placed
    ''' by spelling.
    ''' </summary>
    Public refaa_fault As BitFieldContainer
    Public refaa_pps_error As BitFieldContainer
    Public refaa_unfault As BitFieldContainer
    Public refaa_valid As BitFieldContainer
    ''' <summary>
    ''' The four auxiliary inputs refaux0 to refaux3 keep the digit inside the name. The digit is
    ''' carried into the JsonName unchanged, as Refaux0Fault shows, so they are four distinct keys
    ''' rather than indices of one array.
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
    ''' The ordinary alphabetical run resumes here after the last reference input, refbb_valid. The
    ''' skew, sysclk, temperature, timestamp, uts and watchdog flags follow the same sorting rule as
    ''' the fields above the reference block.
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
    ''' <summary>
    ''' Watchdog is the only single-word flag. Its JsonName "Watchdog" is just the field name with a
    ''' capital first letter, since there are no underscores to remove.
    ''' </summary>
    Public watchdog As BitFieldContainer

    'arrays
    Public _channel() As irqs_read_channelContainer

    ''' <summary>
    ''' Builds all 72 bit fields and both channel containers, each with Me as its parent. The parent
    ''' is taken ByRef but is only forwarded to the base and is never reassigned here.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        ' The index is forwarded unchanged. irqsContainer creates this level with an empty index
        ' because it is not an array element.
        MyBase.New(name, jsonName, index, parent, False)

        'Instantiate bitfields 
        aux_dpll_fault = New BitFieldContainer("aux_dpll_fault", "AuxDpllFault", Me)
        ' Each bit field is keyed by its JsonName ("AuxDpllFault"), not by its field name, and
        ' every Add below follows this. A lookup in _BitFields therefore needs the PascalCase
        ' string, and changing that string changes the key. All 72 keys in this class are
        ' distinct.
        Me._BitFields.Add(aux_dpll_fault.JsonName, aux_dpll_fault)
        ' Each Add reads JsonName from the field just assigned, so the assignment must come first.
        ' Swapping the two lines would read the field while it still holds its default value,
        ' before the new container exists.
        aux_dpll_lock = New BitFieldContainer("aux_dpll_lock", "AuxDpllLock", Me)
        Me._BitFields.Add(aux_dpll_lock.JsonName, aux_dpll_lock)
        aux_dpll_unfault = New BitFieldContainer("aux_dpll_unfault", "AuxDpllUnfault", Me)
        Me._BitFields.Add(aux_dpll_unfault.JsonName, aux_dpll_unfault)
        aux_dpll_unlock = New BitFieldContainer("aux_dpll_unlock", "AuxDpllUnlock", Me)
        Me._BitFields.Add(aux_dpll_unlock.JsonName, aux_dpll_unlock)
        dclk_deactivate = New BitFieldContainer("dclk_deactivate", "DclkDeactivate", Me)
        Me._BitFields.Add(dclk_deactivate.JsonName, dclk_deactivate)
        ' The JsonName is built by dropping underscores and capitalising each part, and digits
        ' stay in place. For example, dclk_invalid0 becomes Dclk + Invalid0, giving
        ' "DclkInvalid0".
        dclk_invalid0 = New BitFieldContainer("dclk_invalid0", "DclkInvalid0", Me)
        Me._BitFields.Add(dclk_invalid0.JsonName, dclk_invalid0)
        dclk_invalid1 = New BitFieldContainer("dclk_invalid1", "DclkInvalid1", Me)
        Me._BitFields.Add(dclk_invalid1.JsonName, dclk_invalid1)
        dclk_lock = New BitFieldContainer("dclk_lock", "DclkLock", Me)
        Me._BitFields.Add(dclk_lock.JsonName, dclk_lock)
        dclk_primary = New BitFieldContainer("dclk_primary", "DclkPrimary", Me)
        Me._BitFields.Add(dclk_primary.JsonName, dclk_primary)
        dclk_ready = New BitFieldContainer("dclk_ready", "DclkReady", Me)
        Me._BitFields.Add(dclk_ready.JsonName, dclk_ready)
        dclk_secondary = New BitFieldContainer("dclk_secondary", "DclkSecondary", Me)
        Me._BitFields.Add(dclk_secondary.JsonName, dclk_secondary)
        dclk_tod_error = New BitFieldContainer("dclk_tod_error", "DclkTodError", Me)
        Me._BitFields.Add(dclk_tod_error.JsonName, dclk_tod_error)
        dclk_tod_slew_end = New BitFieldContainer("dclk_tod_slew_end", "DclkTodSlewEnd", Me)
        Me._BitFields.Add(dclk_tod_slew_end.JsonName, dclk_tod_slew_end)
        ' The start flag is created after the end flag only because creation follows the
        ' alphabetical declaration order. Nothing in this constructor depends on which of the two
        ' exists first.
        dclk_tod_slew_start = New BitFieldContainer("dclk_tod_slew_start", "DclkTodSlewStart", Me)
        Me._BitFields.Add(dclk_tod_slew_start.JsonName, dclk_tod_slew_start)
        dclk_unlock = New BitFieldContainer("dclk_unlock", "DclkUnlock", Me)
        Me._BitFields.Add(dclk_unlock.JsonName, dclk_unlock)
        dclk_valid0 = New BitFieldContainer("dclk_valid0", "DclkValid0", Me)
        Me._BitFields.Add(dclk_valid0.JsonName, dclk_valid0)
        dclk_valid1 = New BitFieldContainer("dclk_valid1", "DclkValid1", Me)
        Me._BitFields.Add(dclk_valid1.JsonName, dclk_valid1)
        dskew_available = New BitFieldContainer("dskew_available", "DskewAvailable", Me)
        Me._BitFields.Add(dskew_available.JsonName, dskew_available)
        eeprom_complete = New BitFieldContainer("eeprom_complete", "EepromComplete", Me)
        Me._BitFields.Add(eeprom_complete.JsonName, eeprom_complete)
        eeprom_fault = New BitFieldContainer("eeprom_fault", "EepromFault", Me)
        Me._BitFields.Add(eeprom_fault.JsonName, eeprom_fault)
        iuts0_invalid = New BitFieldContainer("iuts0_invalid", "Iuts0Invalid", Me)
        Me._BitFields.Add(iuts0_invalid.JsonName, iuts0_invalid)
        iuts0_valid = New BitFieldContainer("iuts0_valid", "Iuts0Valid", Me)
        Me._BitFields.Add(iuts0_valid.JsonName, iuts0_valid)
        iuts1_invalid = New BitFieldContainer("iuts1_invalid", "Iuts1Invalid", Me)
        Me._BitFields.Add(iuts1_invalid.JsonName, iuts1_invalid)
        iuts1_valid = New BitFieldContainer("iuts1_valid", "Iuts1Valid", Me)
        Me._BitFields.Add(iuts1_valid.JsonName, iuts1_valid)
        pps0_event = New BitFieldContainer("pps0_event", "Pps0Event", Me)
        Me._BitFields.Add(pps0_event.JsonName, pps0_event)
        pps1_event = New BitFieldContainer("pps1_event", "Pps1Event", Me)
        Me._BitFields.Add(pps1_event.JsonName, pps1_event)
        ' This begins the reference-input block: 8 inputs times 4 flags gives 32 create/Add pairs,
        ' through refbb_valid. Traced through the naming rule, refa_pps_error splits into refa,
        ' pps and error, which become "RefaPpsError".
        refa_fault = New BitFieldContainer("refa_fault", "RefaFault", Me)
        Me._BitFields.Add(refa_fault.JsonName, refa_fault)
        refa_pps_error = New BitFieldContainer("refa_pps_error", "RefaPpsError", Me)
        Me._BitFields.Add(refa_pps_error.JsonName, refa_pps_error)
        refa_unfault = New BitFieldContainer("refa_unfault", "RefaUnfault", Me)
        Me._BitFields.Add(refa_unfault.JsonName, refa_unfault)
        refa_valid = New BitFieldContainer("refa_valid", "RefaValid", Me)
        Me._BitFields.Add(refa_valid.JsonName, refa_valid)
        refaa_fault = New BitFieldContainer("refaa_fault", "RefaaFault", Me)
        Me._BitFields.Add(refaa_fault.JsonName, refaa_fault)
        refaa_pps_error = New BitFieldContainer("refaa_pps_error", "RefaaPpsError", Me)
        Me._BitFields.Add(refaa_pps_error.JsonName, refaa_pps_error)
        refaa_unfault = New BitFieldContainer("refaa_unfault", "RefaaUnfault", Me)
        Me._BitFields.Add(refaa_unfault.JsonName, refaa_unfault)
        refaa_valid = New BitFieldContainer("refaa_valid", "RefaaValid", Me)
        Me._BitFields.Add(refaa_valid.JsonName, refaa_valid)
        refaux0_fault = New BitFieldContainer("refaux0_fault", "Refaux0Fault", Me)
        Me._BitFields.Add(refaux0_fault.JsonName, refaux0_fault)
        ' Digits inside a name do not start a new capital. refaux0_pps_error splits on underscores
        ' into refaux0, pps and error, giving "Refaux0PpsError" and not "RefAux0PpsError".
        refaux0_pps_error = New BitFieldContainer("refaux0_pps_error", "Refaux0PpsError", Me)
        Me._BitFields.Add(refaux0_pps_error.JsonName, refaux0_pps_error)
        refaux0_unfault = New BitFieldContainer("refaux0_unfault", "Refaux0Unfault", Me)
        Me._BitFields.Add(refaux0_unfault.JsonName, refaux0_unfault)
        refaux0_valid = New BitFieldContainer("refaux0_valid", "Refaux0Valid", Me)
        Me._BitFields.Add(refaux0_valid.JsonName, refaux0_valid)
        refaux1_fault = New BitFieldContainer("refaux1_fault", "Refaux1Fault", Me)
        Me._BitFields.Add(refaux1_fault.JsonName, refaux1_fault)
        refaux1_pps_error = New BitFieldContainer("refaux1_pps_error", "Refaux1PpsError", Me)
        Me._BitFields.Add(refaux1_pps_error.JsonName, refaux1_pps_error)
        refaux1_unfault = New BitFieldContainer("refaux1_unfault", "Refaux1Unfault", Me)
        Me._BitFields.Add(refaux1_unfault.JsonName, refaux1_unfault)
        refaux1_valid = New BitFieldContainer("refaux1_valid", "Refaux1Valid", Me)
        Me._BitFields.Add(refaux1_valid.JsonName, refaux1_valid)
        refaux2_fault = New BitFieldContainer("refaux2_fault", "Refaux2Fault", Me)
        Me._BitFields.Add(refaux2_fault.JsonName, refaux2_fault)
        refaux2_pps_error = New BitFieldContainer("refaux2_pps_error", "Refaux2PpsError", Me)
        Me._BitFields.Add(refaux2_pps_error.JsonName, refaux2_pps_error)
        refaux2_unfault = New BitFieldContainer("refaux2_unfault", "Refaux2Unfault", Me)
        Me._BitFields.Add(refaux2_unfault.JsonName, refaux2_unfault)
        refaux2_valid = New BitFieldContainer("refaux2_valid", "Refaux2Valid", Me)
        Me._BitFields.Add(refaux2_valid.JsonName, refaux2_valid)
        refaux3_fault = New BitFieldContainer("refaux3_fault", "Refaux3Fault", Me)
        Me._BitFields.Add(refaux3_fault.JsonName, refaux3_fault)
        refaux3_pps_error = New BitFieldContainer("refaux3_pps_error", "Refaux3PpsError", Me)
        Me._BitFields.Add(refaux3_pps_error.JsonName, refaux3_pps_error)
        refaux3_unfault = New BitFieldContainer("refaux3_unfault", "Refaux3Unfault", Me)
        Me._BitFields.Add(refaux3_unfault.JsonName, refaux3_unfault)
        refaux3_valid = New BitFieldContainer("refaux3_valid", "Refaux3Valid", Me)
        Me._BitFields.Add(refaux3_valid.JsonName, refaux3_valid)
        refb_fault = New BitFieldContainer("refb_fault", "RefbFault", Me)
        Me._BitFields.Add(refb_fault.JsonName, refb_fault)
        refb_pps_error = New BitFieldContainer("refb_pps_error", "RefbPpsError", Me)
        Me._BitFields.Add(refb_pps_error.JsonName, refb_pps_error)
        refb_unfault = New BitFieldContainer("refb_unfault", "RefbUnfault", Me)
        Me._BitFields.Add(refb_unfault.JsonName, refb_unfault)
        refb_valid = New BitFieldContainer("refb_valid", "RefbValid", Me)
        Me._BitFields.Add(refb_valid.JsonName, refb_valid)
        refbb_fault = New BitFieldContainer("refbb_fault", "RefbbFault", Me)
        Me._BitFields.Add(refbb_fault.JsonName, refbb_fault)
        refbb_pps_error = New BitFieldContainer("refbb_pps_error", "RefbbPpsError", Me)
        Me._BitFields.Add(refbb_pps_error.JsonName, refbb_pps_error)
        refbb_unfault = New BitFieldContainer("refbb_unfault", "RefbbUnfault", Me)
        Me._BitFields.Add(refbb_unfault.JsonName, refbb_unfault)
        refbb_valid = New BitFieldContainer("refbb_valid", "RefbbValid", Me)
        Me._BitFields.Add(refbb_valid.JsonName, refbb_valid)
        ' The last pair of the reference block ends just above. Counting from aux_dpll_fault, 58
        ' bit fields have been created at this point, and 14 more follow.
        skew_limit_exceeded = New BitFieldContainer("skew_limit_exceeded", "SkewLimitExceeded", Me)
        Me._BitFields.Add(skew_limit_exceeded.JsonName, skew_limit_exceeded)
        skew_update = New BitFieldContainer("skew_update", "SkewUpdate", Me)
        Me._BitFields.Add(skew_update.JsonName, skew_update)
        sysclk_cal_end = New BitFieldContainer("sysclk_cal_end", "SysclkCalEnd", Me)
        Me._BitFields.Add(sysclk_cal_end.JsonName, sysclk_cal_end)
        sysclk_cal_start = New BitFieldContainer("sysclk_cal_start", "SysclkCalStart", Me)
        Me._BitFields.Add(sysclk_cal_start.JsonName, sysclk_cal_start)
        sysclk_lock = New BitFieldContainer("sysclk_lock", "SysclkLock", Me)
        Me._BitFields.Add(sysclk_lock.JsonName, sysclk_lock)
        sysclk_stable = New BitFieldContainer("sysclk_stable", "SysclkStable", Me)
        Me._BitFields.Add(sysclk_stable.JsonName, sysclk_stable)
        sysclk_unlock = New BitFieldContainer("sysclk_unlock", "SysclkUnlock", Me)
        Me._BitFields.Add(sysclk_unlock.JsonName, sysclk_unlock)
        ' temperature_warning becomes "TemperatureWarning". A lookup in _BitFields must use that
        ' string exactly as written, because keys are the JsonName values and not the snake_case
        ' field names.
        temperature_warning = New BitFieldContainer("temperature_warning", "TemperatureWarning", Me)
        Me._BitFields.Add(temperature_warning.JsonName, temperature_warning)
        timestamp0_event = New BitFieldContainer("timestamp0_event", "Timestamp0Event", Me)
        Me._BitFields.Add(timestamp0_event.JsonName, timestamp0_event)
        timestamp1_event = New BitFieldContainer("timestamp1_event", "Timestamp1Event", Me)
        Me._BitFields.Add(timestamp1_event.JsonName, timestamp1_event)
        uts_available = New BitFieldContainer("uts_available", "UtsAvailable", Me)
        Me._BitFields.Add(uts_available.JsonName, uts_available)
        uts_error = New BitFieldContainer("uts_error", "UtsError", Me)
        Me._BitFields.Add(uts_error.JsonName, uts_error)
        uts_update = New BitFieldContainer("uts_update", "UtsUpdate", Me)
        Me._BitFields.Add(uts_update.JsonName, uts_update)
        ' This is the 72nd and last create/Add pair, so this constructor adds 72 bit-field entries
        ' to _BitFields in total. Adding a flag means adding both lines here as well as the field
        ' declaration.
        watchdog = New BitFieldContainer("watchdog", "Watchdog", Me)
        Me._BitFields.Add(watchdog.JsonName, watchdog)

        'Instantiate arrays 
        _channel = New irqs_read_channelContainer() { _
            New irqs_read_channelContainer("channel", "Channel", "0", Me), _
            New irqs_read_channelContainer("channel", "Channel", "1", Me)}
        ' Both channels share the name "channel" and the JsonName "Channel"; only the index
        ' strings "0" and "1" tell them apart. The array is registered once under "Channel", not
        ' once per element. Its length of 2 sets the valid indices for channel(). SyncExists is
        ' called only after this last registration, so it sees every bit field and both channels.
        Me._Arrays.Add("Channel", _channel)  'array collection

        'Check for child/parent links
        Me.SyncExists()
    End Sub

    ''' <summary>
    ''' Valid indices are 0 and 1; any other value makes Array.GetValue throw
    ''' IndexOutOfRangeException. UInt16 rules out negative values. GetValue returns Object, and the
    ''' conversion to irqs_read_channelContainer is implicit, which compiles only because this file
    ''' sets Option Strict Off.
    ''' </summary>
    Public Function channel(ByVal index As UInt16) As irqs_read_channelContainer
        ' Arrays are reference types, so _channel and the object stored under "Channel" in _Arrays
        ' are the same array. Replacing an element, for example _channel(1) = x, changes what
        ' channel(1) returns and what _Arrays holds. Assigning a new array to _channel updates
        ' neither the _Arrays entry nor the length of 2. The UInt16 index widens to Integer before
        ' the call to GetValue.
        Return _channel.GetValue(index)
    End Function

End Class
