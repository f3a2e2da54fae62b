' Defines register-group nodes of a hierarchyContainer tree. Each node is built with an API name,
' a JSON name and an index. Constructors that have fields create one BitFieldContainer per field
' with Me as owner. Each is registered in the inherited _BitFields dictionary under its JsonName,
' which is the key loadFromJson matches against incoming JSON property names. Every constructor
' ends with SyncExists, which derives Exists, ReadOnlyContent and WriteContent from whatever was
' registered before it, so all registration has to come first.
Imports DORMELIA.Parsing
Imports Newtonsoft.Json
Imports DortaTor.Hardware
Imports DortaTor.Memory
''' <summary>
''' Registers only bitfields, with no sub-levels or arrays, so its Exists, ReadOnlyContent and
''' WriteContent flags come from these bitfields alone.
''' </summary>
Public Class eepromContainer
    Inherits hierarchyContainer
    Public eeprom_sequence As BitFieldContainer
    Public nv_condition As BitFieldContainer
    Public nv_fast_mode As BitFieldContainer
    Public nv_load As BitFieldContainer
    Public nv_load_test_mode As BitFieldContainer
    Public nv_save As BitFieldContainer
    Public nv_write_enable As BitFieldContainer
    ''' <summary>
    ''' The four nv_status_* fields are created with API names without the nv_ prefix (status_fault,
    ''' status_fault_crc, status_load, status_save), so the name each bitfield carries differs from
    ''' the field that holds it here.
    ''' </summary>
    Public nv_status_fault As BitFieldContainer
    Public nv_status_fault_crc As BitFieldContainer
    Public nv_status_load As BitFieldContainer
    Public nv_status_save As BitFieldContainer
    Public eeprom_sequence_0 As BitFieldContainer
    Public eeprom_sequence_1 As BitFieldContainer
    Public eeprom_sequence_2 As BitFieldContainer
    Public eeprom_sequence_3 As BitFieldContainer
    Public eeprom_sequence_4 As BitFieldContainer
    Public eeprom_sequence_5 As BitFieldContainer
    Public eeprom_sequence_6 As BitFieldContainer
    Public eeprom_sequence_7 As BitFieldContainer
    Public eeprom_sequence_8 As BitFieldContainer
    Public eeprom_sequence_9 As BitFieldContainer
    Public eeprom_sequence_10 As BitFieldContainer
    Public eeprom_sequence_11 As BitFieldContainer
    Public eeprom_sequence_12 As BitFieldContainer
    Public eeprom_sequence_13 As BitFieldContainer
    Public eeprom_sequence_14 As BitFieldContainer

    ''' <summary>
    ''' Passes IsTop False to the base, so UniqueName for this node is built from its name, its
    ''' index and its parent chain. The base field initializers have already created _BitFields by
    ''' the time MyBase.New returns, which is why the Add calls below can run straight after it.
    ''' </summary>
    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        ' Dictionary.Add throws ArgumentException when the key is already present, so any field
        ' added to this node needs a JsonName not yet registered here.
        eeprom_sequence = New BitFieldContainer("eeprom_sequence", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence.JsonName, eeprom_sequence)

        nv_condition = New BitFieldContainer("nv_condition", "NvCondition", Me)
        _BitFields.Add(nv_condition.JsonName, nv_condition)

        nv_fast_mode = New BitFieldContainer("nv_fast_mode", "NvFastMode", Me)
        _BitFields.Add(nv_fast_mode.JsonName, nv_fast_mode)

        nv_load = New BitFieldContainer("nv_load", "NvLoad", Me)
        _BitFields.Add(nv_load.JsonName, nv_load)

        nv_load_test_mode = New BitFieldContainer("nv_load_test_mode", "NvLoadTestMode", Me)
        _BitFields.Add(nv_load_test_mode.JsonName, nv_load_test_mode)

        nv_save = New BitFieldContainer("nv_save", "NvSave", Me)
        _BitFields.Add(nv_save.JsonName, nv_save)

        nv_write_enable = New BitFieldContainer("nv_write_enable", "NvWriteEnable", Me)
        _BitFields.Add(nv_write_enable.JsonName, nv_write_enable)

        nv_status_fault = New BitFieldContainer("status_fault", "StatusFault", Me)
        _BitFields.Add(nv_status_fault.JsonName, nv_status_fault)

        nv_status_fault_crc = New BitFieldContainer("status_fault_crc", "StatusFaultCrc", Me)
        _BitFields.Add(nv_status_fault_crc.JsonName, nv_status_fault_crc)

        nv_status_load = New BitFieldContainer("status_load", "StatusLoad", Me)
        _BitFields.Add(nv_status_load.JsonName, nv_status_load)

        nv_status_save = New BitFieldContainer("status_save", "StatusSave", Me)
        _BitFields.Add(nv_status_save.JsonName, nv_status_save)

        eeprom_sequence_0 = New BitFieldContainer("eeprom_sequence_0", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence_0.JsonName, eeprom_sequence_0)

        eeprom_sequence_1 = New BitFieldContainer("eeprom_sequence_1", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence_1.JsonName, eeprom_sequence_1)

        eeprom_sequence_2 = New BitFieldContainer("eeprom_sequence_2", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence_2.JsonName, eeprom_sequence_2)

        eeprom_sequence_3 = New BitFieldContainer("eeprom_sequence_3", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence_3.JsonName, eeprom_sequence_3)

        eeprom_sequence_4 = New BitFieldContainer("eeprom_sequence_4", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence_4.JsonName, eeprom_sequence_4)

        eeprom_sequence_5 = New BitFieldContainer("eeprom_sequence_5", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence_5.JsonName, eeprom_sequence_5)

        eeprom_sequence_6 = New BitFieldContainer("eeprom_sequence_6", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence_6.JsonName, eeprom_sequence_6)

        eeprom_sequence_7 = New BitFieldContainer("eeprom_sequence_7", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence_7.JsonName, eeprom_sequence_7)

        eeprom_sequence_8 = New BitFieldContainer("eeprom_sequence_8", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence_8.JsonName, eeprom_sequence_8)

        eeprom_sequence_9 = New BitFieldContainer("eeprom_sequence_9", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence_9.JsonName, eeprom_sequence_9)

        eeprom_sequence_10 = New BitFieldContainer("eeprom_sequence_10", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence_10.JsonName, eeprom_sequence_10)

        eeprom_sequence_11 = New BitFieldContainer("eeprom_sequence_11", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence_11.JsonName, eeprom_sequence_11)

        eeprom_sequence_12 = New BitFieldContainer("eeprom_sequence_12", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence_12.JsonName, eeprom_sequence_12)

        eeprom_sequence_13 = New BitFieldContainer("eeprom_sequence_13", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence_13.JsonName, eeprom_sequence_13)

        eeprom_sequence_14 = New BitFieldContainer("eeprom_sequence_14", "EepromSequence", Me)
        _BitFields.Add(eeprom_sequence_14.JsonName, eeprom_sequence_14)

        ' The flags are computed only inside SyncExists, so it has to run after the last Add; a
        ' bitfield added after this call would not change Exists, ReadOnlyContent or WriteContent.
        SyncExists()
    End Sub
End Class
''' <summary>
''' Registers no bitfields, levels or arrays, so SyncExists leaves all three flags False, and a
''' parent's ConfigJson and ReadOnlyJson never write this node.
''' </summary>
Public Class tdc_auxiliary_readContainer
    Inherits hierarchyContainer

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        ' With an empty _BitFields, loadFromJson on this node applies nothing and reports every
        ' string-valued property as unknown, except _index and _name.
        SyncExists()
    End Sub
End Class
''' <summary>
''' Same empty shape as tdc_auxiliary_readContainer: Exists stays False, so it is skipped in JSON
''' output.
''' </summary>
Public Class eng_keyContainer
    Inherits hierarchyContainer

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        SyncExists()
    End Sub
End Class
Public Class eng_pd_resetContainer
    Inherits hierarchyContainer

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        SyncExists()
    End Sub
End Class
''' <summary>
''' Empty like the engineering containers around it; fields would have to be added before SyncExists
''' for this node to appear in output.
''' </summary>
Public Class full_feature_keyContainer
    Inherits hierarchyContainer

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        SyncExists()
    End Sub
End Class
Public Class eng_ldo_bandgapContainer
    Inherits hierarchyContainer

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        SyncExists()
    End Sub
End Class
Public Class eng_auxiliaryContainer
    Inherits hierarchyContainer

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        SyncExists()
    End Sub
End Class
Public Class eng_testadc_readbackContainer
    Inherits hierarchyContainer

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        SyncExists()
    End Sub
End Class
Public Class eng_tdc_digitalContainer
    Inherits hierarchyContainer

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        SyncExists()
    End Sub
End Class
Public Class eng_tdc_analogContainer
    Inherits hierarchyContainer

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        SyncExists()
    End Sub
End Class
Public Class eng_signatureContainer
    Inherits hierarchyContainer

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        SyncExists()
    End Sub
End Class
''' <summary>
''' Also registers nothing, so GetAllBitfields on it returns an empty list.
''' </summary>
Public Class eng_scanContainer
    Inherits hierarchyContainer

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        SyncExists()
    End Sub
End Class
''' <summary>
''' Registers eighteen bitfields and no children, so its flags depend only on which of these report
''' Exists after their own SyncExists.
''' </summary>
Public Class channel_profileContainer
    Inherits hierarchyContainer
    Public bandwidth As BitFieldContainer
    Public buildout_n As BitFieldContainer
    Public buildout_frac As BitFieldContainer
    Public buildout_mod As BitFieldContainer
    Public enable As BitFieldContainer
    Public ext_zd As BitFieldContainer
    Public faq_bw_scale As BitFieldContainer
    Public faq_lock_time As BitFieldContainer
    Public faq_lock_timeout As BitFieldContainer
    Public int_zd_driver_path As BitFieldContainer
    Public lf_base As BitFieldContainer
    Public loop_mode As BitFieldContainer
    Public select_priority As BitFieldContainer
    Public source_path As BitFieldContainer
    Public tag_mode As BitFieldContainer
    Public zero_delay_n As BitFieldContainer
    Public zero_delay_path_external As BitFieldContainer
    Public zero_delay_path_internal As BitFieldContainer

    Public Sub New(name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        bandwidth = New BitFieldContainer("bandwidth", "Bandwidth", Me)
        _BitFields.Add(bandwidth.JsonName, bandwidth)

        buildout_n = New BitFieldContainer("buildout_n", "BuildoutN", Me)
        _BitFields.Add(buildout_n.JsonName, buildout_n)

        buildout_frac = New BitFieldContainer("buildout_frac", "BuildoutFrac", Me)
        _BitFields.Add(buildout_frac.JsonName, buildout_frac)

        buildout_mod = New BitFieldContainer("buildout_mod", "BuildoutMod", Me)
        _BitFields.Add(buildout_mod.JsonName, buildout_mod)

        ' The field is named enable, but its bitfield is registered as enable_bf / EnableBf, so
        ' JSON input must use the key EnableBf to reach it.
        enable = New BitFieldContainer("enable_bf", "EnableBf", Me)
        _BitFields.Add(enable.JsonName, enable)

        ext_zd = New BitFieldContainer("ext_zd", "ExtZd", Me)
        _BitFields.Add(ext_zd.JsonName, ext_zd)

        faq_bw_scale = New BitFieldContainer("faq_bw_scale", "FaqBwScale", Me)
        _BitFields.Add(faq_bw_scale.JsonName, faq_bw_scale)

        faq_lock_time = New BitFieldContainer("faq_lock_time", "FaqLockTime", Me)
        _BitFields.Add(faq_lock_time.JsonName, faq_lock_time)

        faq_lock_timeout = New BitFieldContainer("faq_lock_timeout", "FaqLockTimeout", Me)
        _BitFields.Add(faq_lock_timeout.JsonName, faq_lock_timeout)

        int_zd_driver_path = New BitFieldContainer("int_zd_driver_path", "IntZdDriverPath", Me)
        _BitFields.Add(int_zd_driver_path.JsonName, int_zd_driver_path)

        lf_base = New BitFieldContainer("lf_base", "LfBase", Me)
        _BitFields.Add(lf_base.JsonName, lf_base)

        loop_mode = New BitFieldContainer("loop_mode", "LoopMode", Me)
        _BitFields.Add(loop_mode.JsonName, loop_mode)

        select_priority = New BitFieldContainer("select_priority", "SelectPriority", Me)
        _BitFields.Add(select_priority.JsonName, select_priority)

        source_path = New BitFieldContainer("source_path", "SourcePath", Me)
        _BitFields.Add(source_path.JsonName, source_path)

        tag_mode = New BitFieldContainer("tag_mode", "TagMode", Me)
        _BitFields.Add(tag_mode.JsonName, tag_mode)

        zero_delay_n = New BitFieldContainer("zero_delay_n", "ZeroDelayN", Me)
        _BitFields.Add(zero_delay_n.JsonName, zero_delay_n)

        zero_delay_path_external = New BitFieldContainer("zero_delay_path_external", "ZeroDelayPathExternal", Me)
        _BitFields.Add(zero_delay_path_external.JsonName, zero_delay_path_external)

        zero_delay_path_internal = New BitFieldContainer("zero_delay_path_internal", "ZeroDelayPathInternal", Me)
        _BitFields.Add(zero_delay_path_internal.JsonName, zero_delay_path_internal)

        ' Runs after all eighteen registrations, for the same reason as in eepromContainer.
        SyncExists()
    End Sub
End Class
