Imports DortaTor.Devices.MemoryMap
Imports DortaTor.Devices.Generics

''' <summary>
''' Top level of the register map: single blocks are registered as levels, repeated blocks as
''' arrays, and the three all_*_reg entries as bit fields on this level itself.
''' </summary>
Public Class Container
    Inherits hierarchyContainer

    ''' <summary>
    ''' These bit fields sit on this top level itself rather than inside a child block. Each one is
    ''' built with Me as its parent in New and added to _BitFields under its jsonName, for example
    ''' all_pd_reg under "AllPdReg".
    ''' </summary>
    Public all_calibrate_reg As BitFieldContainer
    Public all_pd_reg As BitFieldContainer
    Public all_sync_reg As BitFieldContainer

    ''' <summary>
    ''' These blocks occur once each. Each is built in New with an empty index string and added to
    ''' _Levels under its jsonName, so serial_port can be reached through this field and also under
    ''' the key "SerialPort".
    ''' </summary>
    Public serial_port As serial_portContainer
    Public mpins As mpinsContainer
    Public op_ctl As op_ctlContainer
    ''' <summary>
    ''' A leading underscore marks a repeated block. New fills the array with elements whose index
    ''' strings "0", "1", ... match their positions, and code reads it through the accessor function
    ''' of the same name without the underscore.
    ''' </summary>
    Public _lf_coefficients() As lf_coefficientsContainer
    Public temp_sensor As temp_sensorContainer
    Public tdc_auxiliary As tdc_auxiliaryContainer
    Public _embedded_data() As embedded_dataContainer
    Public authentication As authenticationContainer
    Public authentication_readback As authentication_readbackContainer
    Public delay_skew As delay_skewContainer
    Public eeprom As eepromContainer
    Public tdc_auxiliary_read As tdc_auxiliary_readContainer
    Public eng_key As eng_keyContainer
    Public eng_pd_reset As eng_pd_resetContainer
    Public full_feature_key As full_feature_keyContainer
    Public eng_ldo_bandgap As eng_ldo_bandgapContainer
    Public eng_auxiliary As eng_auxiliaryContainer
    Public eng_testadc_readback As eng_testadc_readbackContainer
    Public eng_tdc_digital As eng_tdc_digitalContainer
    Public eng_tdc_analog As eng_tdc_analogContainer
    Public eng_signature As eng_signatureContainer
    Public eng_scan As eng_scanContainer
    ''' <summary>
    ''' The two channel elements both carry the name "channel" and the jsonName "Channel", and
    ''' differ only by index "0" or "1".
    ''' </summary>
    Public _channel() As channelContainer
    Public irqs As irqsContainer
    Public Dclk As DclkContainer
    Public sysclk As sysclkContainer
    Public status As statusContainer
    ''' <summary>
    ''' This is the largest array here, with fourteen profile elements, ahead of the eight in _refs
    ''' and the two in each other array filled in New.
    ''' </summary>
    Public _src_profile() As src_profileContainer
    Public _refs() As refsContainer
    Public _aux_nco() As aux_ncoContainer
    Public _aux_ts() As aux_tsContainer
    Public _aux_tdc() As aux_tdcContainer

    ''' <summary>
    ''' Every child is built with Me as its parent, so the whole tree hangs off this instance once
    ''' the constructor returns.
    ''' </summary>
    Public Sub New(ByVal name As String, jsonName As String, index As String, ByRef parent As hierarchyContainer)
        ' The base constructor runs before any child is built. The _BitFields, _Levels and _Arrays
        ' collections filled below belong to the base class, so they must be usable once this call
        ' returns.
        MyBase.New(name, jsonName, index, parent, True)

        ' Bit fields are registered under their jsonName (the second argument), not the snake_case
        ' name.
        all_calibrate_reg = New BitFieldContainer("all_calibrate_reg", "AllCalibrateReg", Me)
        _BitFields.Add(all_calibrate_reg.jsonName, all_calibrate_reg)
        all_pd_reg = New BitFieldContainer("all_pd_reg", "AllPdReg", Me)
        _BitFields.Add(all_pd_reg.jsonName, all_pd_reg)
        all_sync_reg = New BitFieldContainer("all_sync_reg", "AllSyncReg", Me)
        _BitFields.Add(all_sync_reg.jsonName, all_sync_reg)

        ' Levels get an empty index string; only array elements carry one. The key is again the
        ' jsonName.
        serial_port = New serial_portContainer("serial_port", "SerialPort", "", Me)
        Me._Levels.Add(serial_port.jsonName, serial_port)
        mpins = New mpinsContainer("mpins", "Mpins", "", Me)
        Me._Levels.Add(mpins.jsonName, mpins)
        op_ctl = New op_ctlContainer("op_ctl", "OpCtl", "", Me)
        Me._Levels.Add(op_ctl.jsonName, op_ctl)
        ' Array elements share both names and differ only by their index string, starting at "0".
        ' The key given to _Arrays.Add is a literal equal to the elements' jsonName.
        _lf_coefficients = {New lf_coefficientsContainer("lf_coefficients", "LfCoefficients", "0", Me), New lf_coefficientsContainer("lf_coefficients", "LfCoefficients", "1", Me)}
        ' This literal key must match the jsonName given to the elements above. If
        ' "LfCoefficients" changes in one place and not the other, the array key and the elements'
        ' jsonName no longer agree.
        Me._Arrays.Add("LfCoefficients", _lf_coefficients)
        temp_sensor = New temp_sensorContainer("temp_sensor", "TempSensor", "", Me)
        Me._Levels.Add(temp_sensor.jsonName, temp_sensor)
        tdc_auxiliary = New tdc_auxiliaryContainer("tdc_auxiliary", "TdcAuxiliary", "", Me)
        Me._Levels.Add(tdc_auxiliary.jsonName, tdc_auxiliary)
        authentication = New authenticationContainer("authentication", "Authentication", "", Me)
        Me._Levels.Add(authentication.jsonName, authentication)
        authentication_readback = New authentication_readbackContainer("authentication_readback", "AuthenticationReadback", "", Me)
        Me._Levels.Add(authentication_readback.jsonName, authentication_readback)
        delay_skew = New delay_skewContainer("delay_skew", "DelaySkew", "", Me)
        Me._Levels.Add(delay_skew.jsonName, delay_skew)
        eeprom = New eepromContainer("eeprom", "Eeprom", "", Me)
        Me._Levels.Add(eeprom.jsonName, eeprom)
        tdc_auxiliary_read = New tdc_auxiliary_readContainer("tdc_auxiliary_read", "TdcAuxiliaryRead", "", Me)
        Me._Levels.Add(tdc_auxiliary_read.jsonName, tdc_auxiliary_read)
        eng_key = New eng_keyContainer("eng_key", "EngKey", "", Me)
        Me._Levels.Add(eng_key.jsonName, eng_key)
        eng_pd_reset = New eng_pd_resetContainer("eng_pd_reset", "EngPdReset", "", Me)
        Me._Levels.Add(eng_pd_reset.jsonName, eng_pd_reset)
        full_feature_key = New full_feature_keyContainer("full_feature_key", "FullFeatureKey", "", Me)
        Me._Levels.Add(full_feature_key.jsonName, full_feature_key)
        eng_ldo_bandgap = New eng_ldo_bandgapContainer("eng_ldo_bandgap", "EngLdoBandgap", "", Me)
        Me._Levels.Add(eng_ldo_bandgap.jsonName, eng_ldo_bandgap)
        eng_auxiliary = New eng_auxiliaryContainer("eng_auxiliary", "EngAuxiliary", "", Me)
        Me._Levels.Add(eng_auxiliary.jsonName, eng_auxiliary)
        eng_testadc_readback = New eng_testadc_readbackContainer("eng_testadc_readback", "EngTestadcReadback", "", Me)
        Me._Levels.Add(eng_testadc_readback.jsonName, eng_testadc_readback)
        eng_tdc_digital = New eng_tdc_digitalContainer("eng_tdc_digital", "EngTdcDigital", "", Me)
        Me._Levels.Add(eng_tdc_digital.jsonName, eng_tdc_digital)
        eng_tdc_analog = New eng_tdc_analogContainer("eng_tdc_analog", "EngTdcAnalog", "", Me)
        Me._Levels.Add(eng_tdc_analog.jsonName, eng_tdc_analog)
        eng_signature = New eng_signatureContainer("eng_signature", "EngSignature", "", Me)
        Me._Levels.Add(eng_signature.jsonName, eng_signature)
        eng_scan = New eng_scanContainer("eng_scan", "EngScan", "", Me)
        Me._Levels.Add(eng_scan.jsonName, eng_scan)
        ' With two channels, channel accepts 0 and 1, and channel(1) returns the element built
        ' with index "1".
        _channel = {New channelContainer("channel", "Channel", "0", Me), New channelContainer("channel", "Channel", "1", Me)}
        Me._Arrays.Add("Channel", _channel)
        irqs = New irqsContainer("irqs", "Irqs", "", Me)
        Me._Levels.Add(irqs.jsonName, irqs)
        ' Unlike the other blocks, Dclk uses the same spelling for its name and its jsonName, so
        ' its _Levels key is "Dclk" rather than a PascalCase form of a snake_case name.
        Dclk = New DclkContainer("Dclk", "Dclk", "", Me)
        Me._Levels.Add(Dclk.jsonName, Dclk)
        sysclk = New sysclkContainer("sysclk", "Sysclk", "", Me)
        Me._Levels.Add(sysclk.jsonName, sysclk)
        status = New statusContainer("status", "Status", "", Me)
        Me._Levels.Add(status.jsonName, status)
        ' Fourteen profiles with indices "0" to "13", so src_profile accepts 0 to 13.
        _src_profile = {New src_profileContainer("src_profile", "SrcProfile", "0", Me), New src_profileContainer("src_profile", "SrcProfile", "1", Me), New src_profileContainer("src_profile", "SrcProfile", "2", Me), New src_profileContainer("src_profile", "SrcProfile", "3", Me), New src_profileContainer("src_profile", "SrcProfile", "4", Me), New src_profileContainer("src_profile", "SrcProfile", "5", Me), New src_profileContainer("src_profile", "SrcProfile", "6", Me), New src_profileContainer("src_profile", "SrcProfile", "7", Me), New src_profileContainer("src_profile", "SrcProfile", "8", Me), New src_profileContainer("src_profile", "SrcProfile", "9", Me), New src_profileContainer("src_profile", "SrcProfile", "10", Me), New src_profileContainer("src_profile", "SrcProfile", "11", Me), New src_profileContainer("src_profile", "SrcProfile", "12", Me), New src_profileContainer("src_profile", "SrcProfile", "13", Me)}
        ' A profile's position in the array equals its index string, so src_profile(5) returns the
        ' element built with "5" and src_profile(13) returns the last one.
        Me._Arrays.Add("SrcProfile", _src_profile)
        ' Eight references with indices "0" to "7", so refs accepts 0 to 7.
        _refs = {New refsContainer("refs", "Refs", "0", Me), New refsContainer("refs", "Refs", "1", Me), New refsContainer("refs", "Refs", "2", Me), New refsContainer("refs", "Refs", "3", Me), New refsContainer("refs", "Refs", "4", Me), New refsContainer("refs", "Refs", "5", Me), New refsContainer("refs", "Refs", "6", Me), New refsContainer("refs", "Refs", "7", Me)}
        ' This array is stored under the key "Refs". refs(7) is the last element, and refs(8) lies
        ' past the end.
        Me._Arrays.Add("Refs", _refs)
        ' The three auxiliary arrays below each hold two elements with indices "0" and "1", so
        ' aux_nco, aux_ts and aux_tdc each accept only 0 and 1.
        _aux_nco = {New aux_ncoContainer("aux_nco", "AuxNco", "0", Me), New aux_ncoContainer("aux_nco", "AuxNco", "1", Me)}
        Me._Arrays.Add("AuxNco", _aux_nco)
        _aux_ts = {New aux_tsContainer("aux_ts", "AuxTs", "0", Me), New aux_tsContainer("aux_ts", "AuxTs", "1", Me)}
        Me._Arrays.Add("AuxTs", _aux_ts)
        _aux_tdc = {New aux_tdcContainer("aux_tdc", "AuxTdc", "0", Me), New aux_tdcContainer("aux_tdc", "AuxTdc", "1", Me)}
        Me._Arrays.Add("AuxTdc", _aux_tdc)

        ' Called only after every bit field, level and array above is registered. New children
        ' belong above this call.
        SyncExists()

    End Sub

    ''' <summary>
    ''' No range check here. Past the end, for example 2 on this two-element array, throws
    ''' IndexOutOfRangeException. UShort rules out negative indices.
    ''' </summary>
    Public Function lf_coefficients(ByVal index As UShort) As lf_coefficientsContainer
        Return _lf_coefficients(index)
    End Function

    Public Function embedded_data(ByVal index As UShort) As embedded_dataContainer
        Return _embedded_data(index)
    End Function

    ''' <summary>
    ''' This follows the same pattern as lf_coefficients: the UShort is used directly as the array
    ''' position. channel(0) gives the element with index "0", and channel(2) throws because only
    ''' two exist.
    ''' </summary>
    Public Function channel(ByVal index As UShort) As channelContainer
        Return _channel(index)
    End Function

    ''' <summary>
    ''' There are fourteen elements, so src_profile(13) is valid and src_profile(14) throws
    ''' IndexOutOfRangeException, because the index is not checked against the count first.
    ''' </summary>
    Public Function src_profile(ByVal index As UShort) As src_profileContainer
        Return _src_profile(index)
    End Function

    ''' <summary>
    ''' refs(0) through refs(7) are valid. Any larger value goes straight to the array and throws.
    ''' </summary>
    Public Function refs(ByVal index As UShort) As refsContainer
        Return _refs(index)
    End Function

    ''' <summary>
    ''' There are two elements, so aux_nco(1) is the last valid call and aux_nco(2) throws.
    ''' </summary>
    Public Function aux_nco(ByVal index As UShort) As aux_ncoContainer
        Return _aux_nco(index)
    End Function

    ''' <summary>
    ''' Like aux_nco, this indexes a two-element array directly, so only 0 and 1 return an element.
    ''' </summary>
    Public Function aux_ts(ByVal index As UShort) As aux_tsContainer
        Return _aux_ts(index)
    End Function

    ''' <summary>
    ''' This indexes the two-element _aux_tdc array directly; 0 and 1 are the only indices that do
    ''' not throw.
    ''' </summary>
    Public Function aux_tdc(ByVal index As UShort) As aux_tdcContainer
        Return _aux_tdc(index)
    End Function
End Class
