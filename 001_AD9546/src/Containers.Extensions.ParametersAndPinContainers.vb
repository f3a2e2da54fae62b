'Hierarchy Blocks
Public Class serial_portContainer
    Inherits hierarchyContainer
    Public addr_loop_ioupdate As BitFieldContainer
    Public addr_loop_length As BitFieldContainer
    Public id_chip_type As BitFieldContainer
    Public id_part As BitFieldContainer
    Public io_update_reg As BitFieldContainer
    Public reg_readbuf As BitFieldContainer
    Public reset_sansregs As BitFieldContainer
    Public reset_soft As BitFieldContainer
    Public reset_soft_dup As BitFieldContainer
    Public scratchpad As BitFieldContainer
    Public spi_4wire As BitFieldContainer
    Public spi_4wire_dup As BitFieldContainer
    Public spi_addr_ascension As BitFieldContainer
    Public spi_addr_ascension_dup As BitFieldContainer
    Public spi_lsbfirst As BitFieldContainer
    Public spi_lsbfirst_dup As BitFieldContainer
    Public spi_version As BitFieldContainer
    Public vendor As BitFieldContainer

    ''' <summary>
    ''' Builds the serial port block in a fixed order. The base is set up first, then 18 fields are
    ''' created and registered one at a time in alphabetical order, and SyncExists runs last, once
    ''' all of them are in _BitFields.
    ''' </summary>
    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        ' VB requires MyBase.New to be the first statement, so the inherited _BitFields collection
        ' used below is set up before any field is created. name, jsonName, index and parent pass
        ' straight through, and the last argument is fixed at False.
        MyBase.New(name, jsonName, index, parent, False)
        ' Me is passed to each BitFieldContainer as its parent, which works because the base
        ' constructor has already run. The first string is the snake_case name and the second the
        ' PascalCase JSON name built from it, so addr_loop_ioupdate becomes AddrLoopIoupdate.
        Me.addr_loop_ioupdate = New BitFieldContainer(
            "addr_loop_ioupdate",
            "AddrLoopIoupdate",
            Me)
        ' The key is read back from the new object's JsonName instead of being repeated as a
        ' literal, so the key matches what the field reports. Two fields with the same JsonName
        ' would collide on this key.
        Me._BitFields.Add(Me.addr_loop_ioupdate.JsonName, Me.addr_loop_ioupdate)


        Me.addr_loop_length = New BitFieldContainer(
            "addr_loop_length",
            "AddrLoopLength",
            Me)
        Me._BitFields.Add(Me.addr_loop_length.JsonName, Me.addr_loop_length)


        Me.id_chip_type = New BitFieldContainer(
            "id_chip_type",
            "IdChipType",
            Me)
        Me._BitFields.Add(Me.id_chip_type.JsonName, Me.id_chip_type)


        Me.id_part = New BitFieldContainer(
            "id_part",
            "IdPart",
            Me)
        Me._BitFields.Add(Me.id_part.JsonName, Me.id_part)


        Me.io_update_reg = New BitFieldContainer(
            "io_update_reg",
            "IoUpdateReg",
            Me)
        Me._BitFields.Add(Me.io_update_reg.JsonName, Me.io_update_reg)


        Me.reg_readbuf = New BitFieldContainer(
            "reg_readbuf",
            "RegReadbuf",
            Me)
        Me._BitFields.Add(Me.reg_readbuf.JsonName, Me.reg_readbuf)


        Me.reset_sansregs = New BitFieldContainer(
            "reset_sansregs",
            "ResetSansregs",
            Me)
        Me._BitFields.Add(Me.reset_sansregs.JsonName, Me.reset_sansregs)


        Me.reset_soft = New BitFieldContainer(
            "reset_soft",
            "ResetSoft",
            Me)
        Me._BitFields.Add(Me.reset_soft.JsonName, Me.reset_soft)


        ' reset_soft and reset_soft_dup are separate objects registered under distinct keys,
        ' ResetSoft and ResetSoftDup. spi_4wire, spi_addr_ascension and spi_lsbfirst below are
        ' paired with their _dup fields in the same way.
        Me.reset_soft_dup = New BitFieldContainer(
            "reset_soft_dup",
            "ResetSoftDup",
            Me)
        Me._BitFields.Add(Me.reset_soft_dup.JsonName, Me.reset_soft_dup)


        Me.scratchpad = New BitFieldContainer(
            "scratchpad",
            "Scratchpad",
            Me)
        Me._BitFields.Add(Me.scratchpad.JsonName, Me.scratchpad)


        ' Only letters that follow an underscore are capitalised in the JSON name. So spi_4wire
        ' becomes Spi4wire, not Spi4Wire, and that spelling is the key it is stored under in
        ' _BitFields.
        Me.spi_4wire = New BitFieldContainer(
            "spi_4wire",
            "Spi4wire",
            Me)
        Me._BitFields.Add(Me.spi_4wire.JsonName, Me.spi_4wire)


        Me.spi_4wire_dup = New BitFieldContainer(
            "spi_4wire_dup",
            "Spi4wireDup",
            Me)
        Me._BitFields.Add(Me.spi_4wire_dup.JsonName, Me.spi_4wire_dup)


        Me.spi_addr_ascension = New BitFieldContainer(
            "spi_addr_ascension",
            "SpiAddrAscension",
            Me)
        Me._BitFields.Add(Me.spi_addr_ascension.JsonName, Me.spi_addr_ascension)


        Me.spi_addr_ascension_dup = New BitFieldContainer(
            "spi_addr_ascension_dup",
            "SpiAddrAscensionDup",
            Me)
        Me._BitFields.Add(Me.spi_addr_ascension_dup.JsonName, Me.spi_addr_ascension_dup)


        Me.spi_lsbfirst = New BitFieldContainer(
            "spi_lsbfirst",
            "SpiLsbfirst",
            Me)
        Me._BitFields.Add(Me.spi_lsbfirst.JsonName, Me.spi_lsbfirst)


        Me.spi_lsbfirst_dup = New BitFieldContainer(
            "spi_lsbfirst_dup",
            "SpiLsbfirstDup",
            Me)
        Me._BitFields.Add(Me.spi_lsbfirst_dup.JsonName, Me.spi_lsbfirst_dup)


        Me.spi_version = New BitFieldContainer(
            "spi_version",
            "SpiVersion",
            Me)
        Me._BitFields.Add(Me.spi_version.JsonName, Me.spi_version)


        Me.vendor = New BitFieldContainer(
            "vendor",
            "Vendor",
            Me)
        ' vendor is the last registration, so _BitFields holds all 18 serial port fields by the
        ' time SyncExists runs just below.
        Me._BitFields.Add(Me.vendor.JsonName, Me.vendor)


        'Synchronized Exists 
        Me.SyncExists()
    End Sub
End Class

''' <summary>
''' Uses the same construction pattern as the serial port block, applied to 44 fields: seven
''' m-config fields, five per-pin fields for each of mpin0 through mpin6, then spi_config and
''' wd_timer.
''' </summary>
Public Class mpinsContainer
    Inherits hierarchyContainer
    Public m0_config As BitFieldContainer
    Public m1_config As BitFieldContainer
    Public m2_config As BitFieldContainer
    Public m3_config As BitFieldContainer
    Public m4_config As BitFieldContainer
    Public m5_config As BitFieldContainer
    Public m6_config As BitFieldContainer
    Public mpin0_driver As BitFieldContainer
    Public mpin0_function_control As BitFieldContainer
    Public mpin0_function_status As BitFieldContainer
    Public mpin0_oe As BitFieldContainer
    Public mpin0_receiver As BitFieldContainer
    Public mpin1_driver As BitFieldContainer
    Public mpin1_function_control As BitFieldContainer
    Public mpin1_function_status As BitFieldContainer
    Public mpin1_oe As BitFieldContainer
    Public mpin1_receiver As BitFieldContainer
    Public mpin2_driver As BitFieldContainer
    Public mpin2_function_control As BitFieldContainer
    Public mpin2_function_status As BitFieldContainer
    Public mpin2_oe As BitFieldContainer
    Public mpin2_receiver As BitFieldContainer
    Public mpin3_driver As BitFieldContainer
    Public mpin3_function_control As BitFieldContainer
    Public mpin3_function_status As BitFieldContainer
    Public mpin3_oe As BitFieldContainer
    Public mpin3_receiver As BitFieldContainer
    Public mpin4_driver As BitFieldContainer
    Public mpin4_function_control As BitFieldContainer
    Public mpin4_function_status As BitFieldContainer
    Public mpin4_oe As BitFieldContainer
    Public mpin4_receiver As BitFieldContainer
    Public mpin5_driver As BitFieldContainer
    Public mpin5_function_control As BitFieldContainer
    Public mpin5_function_status As BitFieldContainer
    Public mpin5_oe As BitFieldContainer
    Public mpin5_receiver As BitFieldContainer
    Public mpin6_driver As BitFieldContainer
    Public mpin6_function_control As BitFieldContainer
    Public mpin6_function_status As BitFieldContainer
    Public mpin6_oe As BitFieldContainer
    Public mpin6_receiver As BitFieldContainer
    Public spi_config As BitFieldContainer
    Public wd_timer As BitFieldContainer

    ''' <summary>
    ''' The order matches serial_portContainer: base first, fields next, SyncExists last. To add a
    ''' field, declare it, create it with Me as parent, and add it to _BitFields before the
    ''' SyncExists call.
    ''' </summary>
    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        ' m0_config through m6_config are registered first, ahead of the mpinN groups further
        ' down. There are seven of them, the same count as mpin0 to mpin6.
        Me.m0_config = New BitFieldContainer(
            "m0_config",
            "M0Config",
            Me)
        Me._BitFields.Add(Me.m0_config.JsonName, Me.m0_config)


        Me.m1_config = New BitFieldContainer(
            "m1_config",
            "M1Config",
            Me)
        Me._BitFields.Add(Me.m1_config.JsonName, Me.m1_config)


        Me.m2_config = New BitFieldContainer(
            "m2_config",
            "M2Config",
            Me)
        Me._BitFields.Add(Me.m2_config.JsonName, Me.m2_config)


        Me.m3_config = New BitFieldContainer(
            "m3_config",
            "M3Config",
            Me)
        Me._BitFields.Add(Me.m3_config.JsonName, Me.m3_config)


        Me.m4_config = New BitFieldContainer(
            "m4_config",
            "M4Config",
            Me)
        Me._BitFields.Add(Me.m4_config.JsonName, Me.m4_config)


        Me.m5_config = New BitFieldContainer(
            "m5_config",
            "M5Config",
            Me)
        Me._BitFields.Add(Me.m5_config.JsonName, Me.m5_config)


        Me.m6_config = New BitFieldContainer(
            "m6_config",
            "M6Config",
            Me)
        Me._BitFields.Add(Me.m6_config.JsonName, Me.m6_config)


        ' Each pin from mpin0 to mpin6 gets the same five fields in the same order: driver,
        ' function_control, function_status, oe and receiver. That gives 35 entries, and a further
        ' pin would need all five declared, created and added to keep the pattern.
        Me.mpin0_driver = New BitFieldContainer(
            "mpin0_driver",
            "Mpin0Driver",
            Me)
        Me._BitFields.Add(Me.mpin0_driver.JsonName, Me.mpin0_driver)


        ' Multi-word names convert segment by segment, so mpin0_function_control gives
        ' Mpin0FunctionControl and the pin number stays inside the first segment of the key.
        Me.mpin0_function_control = New BitFieldContainer(
            "mpin0_function_control",
            "Mpin0FunctionControl",
            Me)
        Me._BitFields.Add(Me.mpin0_function_control.JsonName, Me.mpin0_function_control)


        Me.mpin0_function_status = New BitFieldContainer(
            "mpin0_function_status",
            "Mpin0FunctionStatus",
            Me)
        Me._BitFields.Add(Me.mpin0_function_status.JsonName, Me.mpin0_function_status)


        Me.mpin0_oe = New BitFieldContainer(
            "mpin0_oe",
            "Mpin0Oe",
            Me)
        Me._BitFields.Add(Me.mpin0_oe.JsonName, Me.mpin0_oe)


        Me.mpin0_receiver = New BitFieldContainer(
            "mpin0_receiver",
            "Mpin0Receiver",
            Me)
        Me._BitFields.Add(Me.mpin0_receiver.JsonName, Me.mpin0_receiver)


        Me.mpin1_driver = New BitFieldContainer(
            "mpin1_driver",
            "Mpin1Driver",
            Me)
        Me._BitFields.Add(Me.mpin1_driver.JsonName, Me.mpin1_driver)


        Me.mpin1_function_control = New BitFieldContainer(
            "mpin1_function_control",
            "Mpin1FunctionControl",
            Me)
        Me._BitFields.Add(Me.mpin1_function_control.JsonName, Me.mpin1_function_control)


        Me.mpin1_function_status = New BitFieldContainer(
            "mpin1_function_status",
            "Mpin1FunctionStatus",
            Me)
        Me._BitFields.Add(Me.mpin1_function_status.JsonName, Me.mpin1_function_status)


        Me.mpin1_oe = New BitFieldContainer(
            "mpin1_oe",
            "Mpin1Oe",
            Me)
        Me._BitFields.Add(Me.mpin1_oe.JsonName, Me.mpin1_oe)


        Me.mpin1_receiver = New BitFieldContainer(
            "mpin1_receiver",
            "Mpin1Receiver",
            Me)
        Me._BitFields.Add(Me.mpin1_receiver.JsonName, Me.mpin1_receiver)


        Me.mpin2_driver = New BitFieldContainer(
            "mpin2_driver",
            "Mpin2Driver",
            Me)
        Me._BitFields.Add(Me.mpin2_driver.JsonName, Me.mpin2_driver)


        Me.mpin2_function_control = New BitFieldContainer(
            "mpin2_function_control",
            "Mpin2FunctionControl",
            Me)
        Me._BitFields.Add(Me.mpin2_function_control.JsonName, Me.mpin2_function_control)


        Me.mpin2_function_status = New BitFieldContainer(
            "mpin2_function_status",
            "Mpin2FunctionStatus",
            Me)
        Me._BitFields.Add(Me.mpin2_function_status.JsonName, Me.mpin2_function_status)


        Me.mpin2_oe = New BitFieldContainer(
            "mpin2_oe",
            "Mpin2Oe",
            Me)
        Me._BitFields.Add(Me.mpin2_oe.JsonName, Me.mpin2_oe)


        Me.mpin2_receiver = New BitFieldContainer(
            "mpin2_receiver",
            "Mpin2Receiver",
            Me)
        Me._BitFields.Add(Me.mpin2_receiver.JsonName, Me.mpin2_receiver)


        Me.mpin3_driver = New BitFieldContainer(
            "mpin3_driver",
            "Mpin3Driver",
            Me)
        Me._BitFields.Add(Me.mpin3_driver.JsonName, Me.mpin3_driver)


        Me.mpin3_function_control = New BitFieldContainer(
            "mpin3_function_control",
            "Mpin3FunctionControl",
            Me)
        Me._BitFields.Add(Me.mpin3_function_control.JsonName, Me.mpin3_function_control)


        Me.mpin3_function_status = New BitFieldContainer(
            "mpin3_function_status",
            "Mpin3FunctionStatus",
            Me)
        Me._BitFields.Add(Me.mpin3_function_status.JsonName, Me.mpin3_function_status)


        Me.mpin3_oe = New BitFieldContainer(
            "mpin3_oe",
            "Mpin3Oe",
            Me)
        Me._BitFields.Add(Me.mpin3_oe.JsonName, Me.mpin3_oe)


        Me.mpin3_receiver = New BitFieldContainer(
            "mpin3_receiver",
            "Mpin3Receiver",
            Me)
        Me._BitFields.Add(Me.mpin3_receiver.JsonName, Me.mpin3_receiver)


        Me.mpin4_driver = New BitFieldContainer(
            "mpin4_driver",
            "Mpin4Driver",
            Me)
        Me._BitFields.Add(Me.mpin4_driver.JsonName, Me.mpin4_driver)


        Me.mpin4_function_control = New BitFieldContainer(
            "mpin4_function_control",
            "Mpin4FunctionControl",
            Me)
        Me._BitFields.Add(Me.mpin4_function_control.JsonName, Me.mpin4_function_control)


        Me.mpin4_function_status = New BitFieldContainer(
            "mpin4_function_status",
            "Mpin4FunctionStatus",
            Me)
        Me._BitFields.Add(Me.mpin4_function_status.JsonName, Me.mpin4_function_status)


        Me.mpin4_oe = New BitFieldContainer(
            "mpin4_oe",
            "Mpin4Oe",
            Me)
        Me._BitFields.Add(Me.mpin4_oe.JsonName, Me.mpin4_oe)


        Me.mpin4_receiver = New BitFieldContainer(
            "mpin4_receiver",
            "Mpin4Receiver",
            Me)
        Me._BitFields.Add(Me.mpin4_receiver.JsonName, Me.mpin4_receiver)


        Me.mpin5_driver = New BitFieldContainer(
            "mpin5_driver",
            "Mpin5Driver",
            Me)
        Me._BitFields.Add(Me.mpin5_driver.JsonName, Me.mpin5_driver)


        Me.mpin5_function_control = New BitFieldContainer(
            "mpin5_function_control",
            "Mpin5FunctionControl",
            Me)
        Me._BitFields.Add(Me.mpin5_function_control.JsonName, Me.mpin5_function_control)


        Me.mpin5_function_status = New BitFieldContainer(
            "mpin5_function_status",
            "Mpin5FunctionStatus",
            Me)
        Me._BitFields.Add(Me.mpin5_function_status.JsonName, Me.mpin5_function_status)


        Me.mpin5_oe = New BitFieldContainer(
            "mpin5_oe",
            "Mpin5Oe",
            Me)
        Me._BitFields.Add(Me.mpin5_oe.JsonName, Me.mpin5_oe)


        Me.mpin5_receiver = New BitFieldContainer(
            "mpin5_receiver",
            "Mpin5Receiver",
            Me)
        Me._BitFields.Add(Me.mpin5_receiver.JsonName, Me.mpin5_receiver)


        ' mpin6 is the highest pin group in this block. mpin6_receiver is the last per-pin entry
        ' before the two fields that carry no pin number.
        Me.mpin6_driver = New BitFieldContainer(
            "mpin6_driver",
            "Mpin6Driver",
            Me)
        Me._BitFields.Add(Me.mpin6_driver.JsonName, Me.mpin6_driver)


        Me.mpin6_function_control = New BitFieldContainer(
            "mpin6_function_control",
            "Mpin6FunctionControl",
            Me)
        Me._BitFields.Add(Me.mpin6_function_control.JsonName, Me.mpin6_function_control)


        Me.mpin6_function_status = New BitFieldContainer(
            "mpin6_function_status",
            "Mpin6FunctionStatus",
            Me)
        Me._BitFields.Add(Me.mpin6_function_status.JsonName, Me.mpin6_function_status)


        Me.mpin6_oe = New BitFieldContainer(
            "mpin6_oe",
            "Mpin6Oe",
            Me)
        Me._BitFields.Add(Me.mpin6_oe.JsonName, Me.mpin6_oe)


        Me.mpin6_receiver = New BitFieldContainer(
            "mpin6_receiver",
            "Mpin6Receiver",
            Me)
        Me._BitFields.Add(Me.mpin6_receiver.JsonName, Me.mpin6_receiver)


        ' spi_config and wd_timer are registered after all seven pin groups and carry no pin
        ' number in their names or keys.
        Me.spi_config = New BitFieldContainer(
            "spi_config",
            "SpiConfig",
            Me)
        Me._BitFields.Add(Me.spi_config.JsonName, Me.spi_config)


        Me.wd_timer = New BitFieldContainer(
            "wd_timer",
            "WdTimer",
            Me)
        ' wd_timer is the final registration, so SyncExists sees all 44 entries.
        Me._BitFields.Add(Me.wd_timer.JsonName, Me.wd_timer)


        'Synchronized Exists 
        Me.SyncExists()
    End Sub
End Class

''' <summary>
''' A pass-through block: it declares no BitFieldContainer fields and adds nothing to _BitFields
''' itself. It only runs the base constructor and then SyncExists.
''' </summary>
Public Class op_ctlContainer
    Inherits hierarchyContainer
    'Pass Through 

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        ' Even with no fields, the base constructor runs first and SyncExists still follows. This
        ' block therefore goes through the same setup sequence as the blocks that have fields.
        MyBase.New(name, jsonName, index, parent, False)


        'Synchronized Exists 
        Me.SyncExists()
    End Sub
End Class

''' <summary>
''' Holds eight coefficient fields in four pairs, alpha, beta, delta and gamma. Each pair has a _0
''' and a _1 member registered as distinct entries.
''' </summary>
Public Class lf_coefficientsContainer
    Inherits hierarchyContainer
    Public alpha_0 As BitFieldContainer
    Public alpha_1 As BitFieldContainer
    Public beta_0 As BitFieldContainer
    Public beta_1 As BitFieldContainer
    Public delta_0 As BitFieldContainer
    Public delta_1 As BitFieldContainer
    Public gamma_0 As BitFieldContainer
    Public gamma_1 As BitFieldContainer

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        ' The numeric suffix loses its underscore in the JSON name, so alpha_0 becomes Alpha0 and
        ' alpha_1 becomes Alpha1. This keeps the two members of each pair on different keys.
        Me.alpha_0 = New BitFieldContainer(
            "alpha_0",
            "Alpha0",
            Me)
        Me._BitFields.Add(Me.alpha_0.JsonName, Me.alpha_0)


        Me.alpha_1 = New BitFieldContainer(
            "alpha_1",
            "Alpha1",
            Me)
        Me._BitFields.Add(Me.alpha_1.JsonName, Me.alpha_1)


        Me.beta_0 = New BitFieldContainer(
            "beta_0",
            "Beta0",
            Me)
        Me._BitFields.Add(Me.beta_0.JsonName, Me.beta_0)


        Me.beta_1 = New BitFieldContainer(
            "beta_1",
            "Beta1",
            Me)
        Me._BitFields.Add(Me.beta_1.JsonName, Me.beta_1)


        Me.delta_0 = New BitFieldContainer(
            "delta_0",
            "Delta0",
            Me)
        Me._BitFields.Add(Me.delta_0.JsonName, Me.delta_0)


        Me.delta_1 = New BitFieldContainer(
            "delta_1",
            "Delta1",
            Me)
        Me._BitFields.Add(Me.delta_1.JsonName, Me.delta_1)


        Me.gamma_0 = New BitFieldContainer(
            "gamma_0",
            "Gamma0",
            Me)
        Me._BitFields.Add(Me.gamma_0.JsonName, Me.gamma_0)


        ' gamma_1 is the last of the eight coefficients added before SyncExists runs.
        Me.gamma_1 = New BitFieldContainer(
            "gamma_1",
            "Gamma1",
            Me)
        Me._BitFields.Add(Me.gamma_1.JsonName, Me.gamma_1)


        'Synchronized Exists 
        Me.SyncExists()
    End Sub
End Class

''' <summary>
''' Temperature block with eight fields. One of them is declared under an identifier that differs
''' from the strings it is created and registered with.
''' </summary>
Public Class temp_sensorContainer
    Inherits hierarchyContainer
    Public alarm_threshold_high As BitFieldContainer
    Public alarm_threshold_low As BitFieldContainer
    Public ext_delay_comp_0 As BitFieldContainer
    Public ext_delay_comp_1 As BitFieldContainer
    Public ext_sys_comp As BitFieldContainer
    Public ext_temperature As BitFieldContainer
    ''' <summary>
    ''' temperature is created and registered under Temperature, matching its identifier.
    ''' temperature_alarm below does not follow that match.
    ''' </summary>
    Public temperature As BitFieldContainer
    ''' <summary>
    ''' The identifier is temperature_alarm, but the object it holds is created with the strings
    ''' alarm and Alarm. Code using the field reaches it as temperature_alarm, while code using
    ''' _BitFields reaches it by the key Alarm.
    ''' </summary>
    Public temperature_alarm As BitFieldContainer

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        Me.alarm_threshold_high = New BitFieldContainer(
            "alarm_threshold_high",
            "AlarmThresholdHigh",
            Me)
        Me._BitFields.Add(Me.alarm_threshold_high.JsonName, Me.alarm_threshold_high)


        Me.alarm_threshold_low = New BitFieldContainer(
            "alarm_threshold_low",
            "AlarmThresholdLow",
            Me)
        Me._BitFields.Add(Me.alarm_threshold_low.JsonName, Me.alarm_threshold_low)


        ' ext_delay_comp_0 and ext_delay_comp_1 follow the same suffix rule as the coefficient
        ' pairs, giving ExtDelayComp0 and ExtDelayComp1.
        Me.ext_delay_comp_0 = New BitFieldContainer(
            "ext_delay_comp_0",
            "ExtDelayComp0",
            Me)
        Me._BitFields.Add(Me.ext_delay_comp_0.JsonName, Me.ext_delay_comp_0)


        Me.ext_delay_comp_1 = New BitFieldContainer(
            "ext_delay_comp_1",
            "ExtDelayComp1",
            Me)
        Me._BitFields.Add(Me.ext_delay_comp_1.JsonName, Me.ext_delay_comp_1)


        Me.ext_sys_comp = New BitFieldContainer(
            "ext_sys_comp",
            "ExtSysComp",
            Me)
        Me._BitFields.Add(Me.ext_sys_comp.JsonName, Me.ext_sys_comp)


        Me.ext_temperature = New BitFieldContainer(
            "ext_temperature",
            "ExtTemperature",
            Me)
        Me._BitFields.Add(Me.ext_temperature.JsonName, Me.ext_temperature)


        Me.temperature = New BitFieldContainer(
            "temperature",
            "Temperature",
            Me)
        Me._BitFields.Add(Me.temperature.JsonName, Me.temperature)


        ' These strings do not follow the field identifier. The object is created as alarm and
        ' Alarm, so its JsonName reads Alarm rather than TemperatureAlarm.
        Me.temperature_alarm = New BitFieldContainer(
            "alarm",
            "Alarm",
            Me)
        ' Because the key comes from JsonName, this entry is stored under Alarm, not under a key
        ' derived from temperature_alarm.
        Me._BitFields.Add(Me.temperature_alarm.JsonName, Me.temperature_alarm)


        'Synchronized Exists 
        Me.SyncExists()
    End Sub
End Class

''' <summary>
''' Another pass-through block with no fields of its own: it runs the base constructor, then
''' SyncExists.
''' </summary>
Public Class tdc_auxiliaryContainer
    Inherits hierarchyContainer
    'Pass Through 

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)


        'Synchronized Exists 
        Me.SyncExists()
    End Sub
End Class

''' <summary>
''' Pass-through as well. Nothing is added to _BitFields here, and the constructor arguments go
''' unchanged to hierarchyContainer.
''' </summary>
Public Class embedded_dataContainer
    Inherits hierarchyContainer
    'Pass Through 

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)


        'Synchronized Exists 
        Me.SyncExists()
    End Sub
End Class

''' <summary>
''' Pass-through block with the same two-step constructor, base setup followed by SyncExists.
''' </summary>
Public Class authenticationContainer
    Inherits hierarchyContainer
    'Pass Through 

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)


        'Synchronized Exists 
        Me.SyncExists()
    End Sub
End Class

''' <summary>
''' Pass-through block, built exactly like authenticationContainer above apart from its class name.
''' </summary>
Public Class authentication_readbackContainer
    Inherits hierarchyContainer
    'Pass Through 

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)


        'Synchronized Exists 
        Me.SyncExists()
    End Sub
End Class

''' <summary>
''' Holds seven fields, each created with Me as parent and registered under its JSON name before
''' SyncExists runs.
''' </summary>
Public Class delay_skewContainer
    Inherits hierarchyContainer
    Public en_div1 As BitFieldContainer
    Public en_mpin_pullup As BitFieldContainer
    Public loopback_path As BitFieldContainer
    Public pd As BitFieldContainer
    Public rosc_period As BitFieldContainer
    Public sel_replica_path As BitFieldContainer
    Public slew As BitFieldContainer

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        ' en_div1 converts to EnDiv1, with the digit kept on the div segment. en_mpin_pullup,
        ' next, gives EnMpinPullup.
        Me.en_div1 = New BitFieldContainer(
            "en_div1",
            "EnDiv1",
            Me)
        Me._BitFields.Add(Me.en_div1.JsonName, Me.en_div1)


        Me.en_mpin_pullup = New BitFieldContainer(
            "en_mpin_pullup",
            "EnMpinPullup",
            Me)
        Me._BitFields.Add(Me.en_mpin_pullup.JsonName, Me.en_mpin_pullup)


        Me.loopback_path = New BitFieldContainer(
            "loopback_path",
            "LoopbackPath",
            Me)
        Me._BitFields.Add(Me.loopback_path.JsonName, Me.loopback_path)


        ' pd is used as it stands and is registered under the key Pd.
        Me.pd = New BitFieldContainer(
            "pd",
            "Pd",
            Me)
        Me._BitFields.Add(Me.pd.JsonName, Me.pd)


        Me.rosc_period = New BitFieldContainer(
            "rosc_period",
            "RoscPeriod",
            Me)
        Me._BitFields.Add(Me.rosc_period.JsonName, Me.rosc_period)


        Me.sel_replica_path = New BitFieldContainer(
            "sel_replica_path",
            "SelReplicaPath",
            Me)
        Me._BitFields.Add(Me.sel_replica_path.JsonName, Me.sel_replica_path)


        Me.slew = New BitFieldContainer(
            "slew",
            "Slew",
            Me)
        ' slew is the last field added, so SyncExists runs with all seven delay_skew entries
        ' present.
        Me._BitFields.Add(Me.slew.JsonName, Me.slew)


        'Synchronized Exists 
        Me.SyncExists()
    End Sub
End Class
