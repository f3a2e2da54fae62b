' Keeps a view model of one DPLL profile in step with the device's bit fields and turns user edits
' back into bit-field writes. Readback arrives through the handlers registered in
' ConfigureEventDictionary. Each handler compares a bit field with its cached copy, or goes ahead
' when ForceUpdate is set, then stores the value, rebuilds display strings, raises change events
' and calls the Calc methods. Those methods derive the total and cascade divides, the mux
' selections and an encoded feedback-path value from LoopMode and the cached path codes. Writes go
' the other way: setters parse text with ExtractDivideValue and push it through UpdateDivideValue,
' or map a feedback or mux choice to loop_mode and path codes. Most getters return the cached
' readback, not the value last written.
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json
Imports DortaTor.Memory
Imports DortaTor.Memory.BitFields
Public Class DpllProfileManager
    Inherits BaseManager

#Region "Members"
#Region "Input Path Definitions"
    ''' <summary>
    ''' Maps source_path codes to display names. InitializeCollections adds the aux, IUTS and
    ''' feedback entries, and only keys that the source_path field also lists among its enum items
    ''' reach SourceCollection. SourceBitfield looks readback up here, so a code with no entry
    ''' leaves SourceDisplay empty.
    ''' </summary>
    Public _sourceNameDict As New Dictionary(Of UInt16, String) From {
        {31, "Free-run"},
        {0, "RefA"},
        {1, "RefAA"},
        {2, "RefB"},
        {3, "RefBB"}
    }
    ''' <summary>
    ''' Source codes for the auxiliary references; InitializeCollections copies only the first
    ''' NumAuxRefs entries the dictionary enumerates.
    ''' </summary>
    Dim _auxRefSourcesDict As Dictionary(Of UInt16, String) = New Dictionary(Of UInt16, String) From {
        {6, "AuxRef0"},
        {7, "AuxRef1"},
        {11, "AuxRef2"},
        {12, "AuxRef3"}
    }
    ''' <summary>
    ''' Merged into _sourceNameDict only when HasAuxNcos is true.
    ''' </summary>
    Dim _auxNcoSourcesDict As Dictionary(Of UInt16, String) = New Dictionary(Of UInt16, String) From {
        {8, "AuxNCO0"},
        {9, "AuxNCO1"}
    }
    ''' <summary>
    ''' Merged into _sourceNameDict only when HasDigitizedClocking is true.
    ''' </summary>
    Dim _iutsSourcesDict As Dictionary(Of UInt16, String) = New Dictionary(Of UInt16, String) From {
        {13, "IUTS0"},
        {14, "IUTS1"}
    }
    ''' <summary>
    ''' Always merged into _sourceNameDict, whatever the feature flags say.
    ''' </summary>
    Dim _cascadeSourcesDict As Dictionary(Of UInt16, String) = New Dictionary(Of UInt16, String) From {
        {4, "Feedback0"},
        {5, "Feedback1"}
    }
#End Region
#Region "Output Path Definitions"
#Region "DRIVEN BY AD9546 BIT FIELDS - DO NOT MODIFY"
    ''' <summary>
    ''' Codes of the zero_delay_path_external field. The same inputs carry other codes here than in
    ''' _sourceNameDict (the aux references start at 4, not 6). GetExtFeedbackIndex ORs a key with
    ''' 16 and GetFeedbackIndex recovers it with And 7, so keys must stay below 8.
    ''' </summary>
    Public _extFbNameDict As New Dictionary(Of UInt16, String) From {
        {0, "RefA"},
        {1, "RefAA"},
        {2, "RefB"},
        {3, "RefBB"}
    }
    ''' <summary>
    ''' Only the first NumAuxRefs entries are merged into _extFbNameDict.
    ''' </summary>
    Dim _auxRefExtFbDict As Dictionary(Of UInt16, String) = New Dictionary(Of UInt16, String) From {
        {4, "AuxRef0"},
        {5, "AuxRef1"},
        {6, "AuxRef2"},
        {7, "AuxRef3"}
    }
    ''' <summary>
    ''' zero_delay_path_internal codes are even. GetIntFeedbackIndex halves them, so OutB (2)
    ''' becomes 9 in the feedback list, and SetFeedbackPath doubles the low bits back to 2.
    ''' </summary>
    Public _intFbNameDict As New Dictionary(Of UInt16, String) From {
        {0, "OutA"},
        {2, "OutB"},
        {4, "OutC"}
    }
#End Region
#End Region
    ''' <summary>
    ''' Names for the loop mode readback; LoopModeType.Invalid has no entry, so that value leaves
    ''' LoopModeDisplay empty.
    ''' </summary>
    Private _loopModeNameDict As New Dictionary(Of UInt16, String) From {
        {DpllProfileManager.LoopModeType.Pbo, "PBO"},
        {DpllProfileManager.LoopModeType.IntZd, "Int ZD"},
        {DpllProfileManager.LoopModeType.ExtZd, "Ext ZD"}
    }
    ''' <summary>
    ''' Tag-mode codes with names; any other readback, including 0, gives an empty TagModeDisplay.
    ''' </summary>
    Private _tagModeNameDict As New Dictionary(Of UInt16, String) From {
        {1, "Tag Ref"},
        {2, "Tag FB"},
        {3, "Tag Unequal"},
        {4, "Tag Equal"}
    }
    ''' <summary>
    ''' Filled by InitializeCollections with the encoded values of the internal and external
    ''' feedback paths, and looked up by CalcFeedback. Buildout (0) is not added, so when PBO is
    ''' active the lookup fails and FeedbackDisplay is empty.
    ''' </summary>
    Private _feedbackNameDict As New Dictionary(Of UInt16, String)

    ''' <summary>
    ''' Holds the profile's bit-field containers; every read and write in this class goes through
    ''' it.
    ''' </summary>
    Private apiRef As channel_profileContainer
#End Region

#Region "Constructor"
    ''' <summary>
    ''' apiRef is assigned first because ConfigureEventDictionary and InitializeCollections both
    ''' dereference it. InitializeEvents runs only after EventConnections and the collections are
    ''' filled.
    ''' </summary>
    Public Sub New(ByRef profileRef As channel_profileContainer)
        MyBase.New()
        apiRef = profileRef
        Call ConfigureEventDictionary()
        ' SetBitfieldLimits has an empty body in this class, so this call does nothing here.
        Call SetBitfieldLimits()
        Call SetFreqLimits()
        Call InitializeCollections()
        Call InitializeEvents()
    End Sub
#End Region

#Region "Configuration Methods"
    ''' <summary>
    ''' Pairs each bit-field container with the handler that refreshes cached state from it.
    ''' zero_delay_path_internal and tag_mode have no entry; they are read inside
    ''' ExternalZeroDelaySourceBitfield and ConfigurationBitfields.
    ''' </summary>
    Protected Overrides Sub ConfigureEventDictionary()
        MyBase.ConfigureEventDictionary()
        EventConnections.Add(apiRef.enable, AddressOf EnableBitfield)
        EventConnections.Add(apiRef.zero_delay_n, AddressOf ZeroDelayFeedbackDivideBitfield)
        EventConnections.Add(apiRef.buildout_n, AddressOf PboFeedbackDivideBitfield)
        EventConnections.Add(apiRef.buildout_frac, AddressOf FracDivideBitfield)
        EventConnections.Add(apiRef.buildout_mod, AddressOf ModulusDivideBitfield)
        EventConnections.Add(apiRef.bandwidth, AddressOf BandwidthBitfield)
        EventConnections.Add(apiRef.loop_mode, AddressOf ConfigurationBitfields)
        EventConnections.Add(apiRef.source_path, AddressOf SourceBitfield)
        EventConnections.Add(apiRef.zero_delay_path_external, AddressOf ExternalZeroDelaySourceBitfield)
    End Sub

    ''' <summary>
    ''' Turns a user divide into a raw field value: round to an integer, clamp to the UI display
    ''' range, subtract the display offset, then write it as a hex string. With DisplayOffset 1 and
    ''' a range of 1 to 1000, 99.6 rounds to 100, stays in range and writes 99 (&amp;H63).
    ''' Math.Round sends halves to the even neighbour, so 2.5 becomes 2.
    ''' </summary>
    Public Sub UpdateDivideValue(divide As Double, ref As BitFieldContainer)
        Dim divSettings As RangeUISettings = ref.BitField.UISettings
        Dim data As UInt64 = Math.Round(divide)
        data = Math.Max(data, divSettings.DisplayMinimum)
        data = Math.Min(data, divSettings.DisplayMaximum)
        data -= divSettings.DisplayOffset
        ref.SetBitFieldValue(Hex(data))
    End Sub
    ''' <summary>
    ''' Uses Double's default ToString, so the number carries no unit; BandwidthBitfield appends "
    ''' Hz" for BandwidthDisplay.
    ''' </summary>
    Public Function FormatBandwidth(ByVal value As Double) As String
        Return value.ToString
    End Function
    Protected Function ExtractDivideValue(ByVal user_in As String, ByVal current As Double) As Double
        Dim divideValue As Double = current
        Try
            ' Trims leading and trailing '/' characters, parses as Decimal and takes the absolute
            ' value, so "/12.5" gives 12.5 and "-4" gives 4.
            divideValue = Convert.ToDouble(Math.Abs(Convert.ToDecimal(user_in.Trim("/"))))
        Catch ex As FormatException

        Catch ex As NullReferenceException

        End Try
        ' Text that does not parse, or Nothing, yields current, so the setting keeps its value.
        ' Other exceptions, such as one from an overflowing number, are not caught here.
        Return divideValue
    End Function

    ''' <summary>
    ''' Values of ZeroDelayModeMuxSelection: External is 0, Internal 1.
    ''' </summary>
    Public Enum ZDMuxType As UInt16
        External
        Internal
    End Enum
    ''' <summary>
    ''' Values of HitlessMuxSelection. The numbering differs from LoopModeType (IntZd is 0 here but
    ''' 1 there), so SetHitless maps one onto the other instead of copying the number.
    ''' </summary>
    Public Enum ModeMuxType As UInt16
        IntZd
        Pbo
    End Enum
    ''' <summary>
    ''' Raw loop_mode codes as SetHitless and SetZdTypeMux write them (0, 1 and 3). 2 is never
    ''' written by this class; CalcLoopMode treats it like PBO because it is even, while CalcDivide
    ''' gives it the zero-delay divide.
    ''' </summary>
    Public Enum LoopModeType As UInt16
        Pbo
        IntZd
        Invalid
        ExtZd
    End Enum
    ''' <summary>
    ''' Layout of the encoded feedback-path value: bits 0 to 2 hold the path code, bit 3 marks an
    ''' internal zero-delay path and bit 4 an external one. 0 is the buildout (PBO) path.
    ''' </summary>
    Public Enum FeedbackPathMask As UInt16
        Data = 7
        IntZd = 8
        ExtZd = 16
    End Enum
    ''' <summary>
    ''' Arguments of TagFeedbackMuxUpdated. Pbo and ExtZd share 0, so a handler that must tell them
    ''' apart also needs the ZeroDelayModeMuxUpdated that CalcLoopMode raises right after.
    ''' </summary>
    Public Enum FeedbackTagMuxPath As UInt16
        Pbo = 0
        IntZd = 1
        ExtZd = 0
    End Enum
    ''' <summary>
    ''' RefB (2) becomes 2 Or 16 = 18.
    ''' </summary>
    Protected Function GetExtFeedbackIndex(ByVal index As UInt16) As UInt16
        Return index Or FeedbackPathMask.ExtZd
    End Function
    ''' <summary>
    ''' OutC (4) becomes (4 &gt;&gt; 1) Or 8 = 10. The shift drops bit 0, so internal keys must be
    ''' even to stay distinct.
    ''' </summary>
    Protected Function GetIntFeedbackIndex(ByVal index As UInt16) As UInt16
        Return (index >> 1) Or FeedbackPathMask.IntZd
    End Function
    ''' <summary>
    ''' Strips the type flags: 18 And 7 = 2, and 10 And 7 = 2.
    ''' </summary>
    Protected Function GetFeedbackIndex(ByVal index As UInt16) As UInt16
        Return index And FeedbackPathMask.Data
    End Function

    ''' <summary>
    ''' Builds the selectable lists and the feedback name map. Dictionary.Add throws on a duplicate
    ''' key, and the cascade entries are always re-added, so a second call on the same instance
    ''' throws.
    ''' </summary>
    Protected Sub InitializeCollections()
        If HasAuxRefs Then
            Dim i As Integer = 0
            For Each itm As KeyValuePair(Of UInt16, String) In _auxRefSourcesDict
                If i < NumAuxRefs Then
                    _sourceNameDict.Add(itm.Key, itm.Value)
                End If
                i += 1
            Next
            i = 0
            For Each itm As KeyValuePair(Of UInt16, String) In _auxRefExtFbDict
                If i < NumAuxRefs Then
                    _extFbNameDict.Add(itm.Key, itm.Value)
                End If
                i += 1
            Next
        End If
        If HasAuxNcos Then
            For Each itm As KeyValuePair(Of UInt16, String) In _auxNcoSourcesDict
                _sourceNameDict.Add(itm.Key, itm.Value)
            Next
        End If
        If HasDigitizedClocking Then
            For Each itm As KeyValuePair(Of UInt16, String) In _iutsSourcesDict
                _sourceNameDict.Add(itm.Key, itm.Value)
            Next
        End If
        For Each itm As KeyValuePair(Of UInt16, String) In _cascadeSourcesDict
            _sourceNameDict.Add(itm.Key, itm.Value)
        Next
        ' Offers only names whose code appears among the source_path field's enum items, in
        ' _sourceNameDict order.
        Dim esUi As EnumUISettings
        esUi = apiRef.source_path.BitField.UISettings
        For Each itm As KeyValuePair(Of UInt16, String) In _sourceNameDict
            For Each enm As EnumUISettingsItem In esUi.Items
                If itm.Key = enm.Value Then
                    SourceCollection.Add(itm)
                End If
            Next
        Next
        NotifyPropertyChanged("SourceCollection")

        ' Buildout is always the first feedback choice and encodes as 0, the value CalcFeedback
        ' produces when neither zero-delay path is active.
        FeedbackPathCollection.Add(New KeyValuePair(Of UInt16, String)(GetFeedbackIndex(0), "Buildout"))

        ' Internal outputs are stored under their encoded value, so the list values and
        ' FeedbackPathValue share one numbering.
        esUi = apiRef.zero_delay_path_internal.BitField.UISettings
        For Each itm As KeyValuePair(Of UInt16, String) In _intFbNameDict
            For Each enm As EnumUISettingsItem In esUi.Items
                If itm.Key = enm.Value Then
                    FeedbackPathCollection.Add(New KeyValuePair(Of UInt16, String)(GetIntFeedbackIndex(itm.Key), itm.Value))
                    _feedbackNameDict.Add(GetIntFeedbackIndex(itm.Key), itm.Value)
                End If
            Next
        Next
        ' External inputs get bit 4 set, so RefA becomes 16 and cannot clash with the internal
        ' values 8 to 10 or with buildout 0.
        esUi = apiRef.zero_delay_path_external.BitField.UISettings
        For Each itm As KeyValuePair(Of UInt16, String) In _extFbNameDict
            For Each enm As EnumUISettingsItem In esUi.Items
                If itm.Key = enm.Value Then
                    FeedbackPathCollection.Add(New KeyValuePair(Of UInt16, String)(GetExtFeedbackIndex(itm.Key), itm.Value))
                    _feedbackNameDict.Add(GetExtFeedbackIndex(itm.Key), itm.Value)
                End If
            Next
        Next
        NotifyPropertyChanged("FeedbackPathCollection")
    End Sub
    Protected Sub SetBitfieldLimits()
    End Sub
    ''' <summary>
    ''' The limits are 1 Hz and 500,000,000 Hz, each scaled by Hz_to_MHz into the unit FreqMin and
    ''' FreqMax use.
    ''' </summary>
    Public Sub SetFreqLimits()
        FreqMin = 1 * Hz_to_MHz
        FreqMax = 500000000 * Hz_to_MHz
    End Sub
#End Region

#Region "Public Interface"
#Region "Property Changed Notifications"
#Region "Feedback Path Properties"
    ''' <summary> Used to verify bit field is available in DDS</summary>
    Public Property HasTags As Boolean = True
    ''' <summary>
    ''' Bound list of encoded feedback values and names, filled by InitializeCollections.
    ''' </summary>
    Public Property FeedbackPathCollection As ObservableCollection(Of KeyValuePair(Of UInt16, String)) = New ObservableCollection(Of KeyValuePair(Of UInt16, String))
    ''' <summary> Readback display of feedback path as a string.</summary>
    Public Property FeedbackDisplay As String = ""
    ''' <summary>Mask used to internally set ComboBox selections.</summary>
    Protected Property FeedbackPathValue As UInt16
    ''' <summary>Defines a collection of Feedback Path options.</summary>
    Public Property FeedbackPath As UInt16
        Get
            Return FeedbackPathValue
        End Get
        Set(ByVal value As UInt16)
            ' The setter only writes mux and path fields. FeedbackPathValue is assigned only in
            ' CalcFeedback, from readback.
            If value <> FeedbackPathValue Then
                SetFeedbackPath(value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' The part of _sourceNameDict that the source_path field accepts; its keys are the values
    ''' Source takes.
    ''' </summary>
    Public Property SourceCollection As ObservableCollection(Of KeyValuePair(Of UInt16, String)) = New ObservableCollection(Of KeyValuePair(Of UInt16, String))
    ''' <summary>Readback display of the current loop type.</summary>
    Public Property LoopModeDisplay As String = ""
    Public Event LoopModeUpdated(ByVal value As UInt16)
    ''' <summary>Stores the current loop type to automatically raise event when changed.</summary>
    Dim _loopMode As UInt16 = 0
    ''' <summary>Stores and provides access to the current loop type.</summary>
    Public Property LoopMode As UInt16
        Get
            Return _loopMode
        End Get
        Set(ByVal value As UInt16)
            ' Raises LoopModeUpdated only on a change. ConfigurationBitfields sets LoopMode before
            ' the Calc methods, which all branch on it.
            If value <> _loopMode Then
                _loopMode = value
                RaiseEvent LoopModeUpdated(value)
            End If
        End Set
    End Property
    ''' <summary>Readback display of the current tag mode.</summary>
    Public Property TagModeDisplay As String = ""
    Public Event TagModeUpdated(ByVal value As UInt16)
    ''' <summary>Stores the current tag mode to automatically raise event when changed.</summary>
    Dim _tagMode As UInt16 = 0
    ''' <summary>Stores and provides access to the current tag mode type.</summary>
    Public Property TagMode As UInt16
        Get
            Return _tagMode
        End Get
        Set(ByVal value As UInt16)
            If value <> _tagMode Then
                _tagMode = value
                RaiseEvent TagModeUpdated(value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Raised by CalcLoopMode with a FeedbackTagMuxPath value.
    ''' </summary>
    Public Event TagFeedbackMuxUpdated(ByVal selection As UInt16)
    Public Event HitlessMuxUpdated(ByVal selection As UInt16)
    'internal hitless mux output; Pbo/IntZd
    Public Property HitlessMuxSelection As UInt16
    ''' <summary>
    ''' Last value written through HitlessMux; readback updates HitlessMuxSelection but not this
    ''' field.
    ''' </summary>
    Dim _hitlessMux As UInt16 = 0
    Public Property HitlessMux As UInt16
        Get
            Return _hitlessMux
        End Get
        Set(ByVal value As UInt16)
            ' Compared with HitlessMuxSelection, which CalcLoopMode keeps in step with readback. A
            ' write happens only when the request differs from the device's current mux, and
            ' SetHitless then writes loop_mode.
            If value <> HitlessMuxSelection Then
                _hitlessMux = value
                HitlessMuxSelection = value
                SetHitless()
            End If
        End Set
    End Property
    Public Event ZeroDelayModeMuxUpdated(ByVal selection As UInt16)
    ' top-level mux; Pbo/ZD
    Public Property ZeroDelayModeMuxSelection As UInt16
    ''' <summary>
    ''' Last value written through ZeroDelayModeMux; CalcLoopMode updates ZeroDelayModeMuxSelection
    ''' but not this field.
    ''' </summary>
    Dim _zdModeMux As UInt16 = 0
    Public Property ZeroDelayModeMux As UInt16
        Get
            Return _zdModeMux
        End Get
        Set(ByVal value As UInt16)
            ' Compared with the readback-driven ZeroDelayModeMuxSelection; SetZdTypeMux then
            ' writes loop_mode.
            If value <> ZeroDelayModeMuxSelection Then
                _zdModeMux = value
                ZeroDelayModeMuxSelection = value
                SetZdTypeMux()
            End If
        End Set
    End Property
    ''' <summary>
    ''' IntZd writes 1 (LoopModeType.IntZd); any other selection writes 0 (LoopModeType.Pbo).
    ''' </summary>
    Protected Sub SetHitless()
        If HitlessMuxSelection = ModeMuxType.IntZd Then
            apiRef.loop_mode.SetBitFieldValue(1)
        Else : apiRef.loop_mode.SetBitFieldValue(0)
        End If
    End Sub
    ''' <summary>
    ''' External writes 3 (LoopModeType.ExtZd). Internal defers to SetHitless, so leaving external
    ''' mode restores whichever of PBO or internal zero delay HitlessMuxSelection holds.
    ''' </summary>
    Protected Sub SetZdTypeMux()
        If ZeroDelayModeMuxSelection = ZDMuxType.External Then
            apiRef.loop_mode.SetBitFieldValue(3)
        Else : SetHitless()
        End If
    End Sub
#End Region

#Region "Source Properties"
    ''' <summary> Readback display of source path as a string.</summary>
    Public Property SourceDisplay As String = ""
    Public Event SourceChanged(ByVal selection As UInt16)
    Public Property Source As UInt16
        Get
            ' Returns the cached readback, not the value last written.
            Return SourceBitfieldValue
        End Get
        Set(ByVal value As UInt16)
            If value <> SourceBitfieldValue Then
                ' source_path is written as a hex string, while the zero-delay path setters below
                ' pass the number itself.
                apiRef.source_path.SetBitFieldValue(Hex(value))
            End If
        End Set
    End Property
    Public Event IntZeroDelaySourceMuxUpdated(ByVal selection As UInt16)
    'zero_delay_path_internal
    Public Property IntZeroDelaySource As UInt16
        Get
            Return InternalZeroDelaySourceBitfieldValue
        End Get
        Set(ByVal value As UInt16)
            If value <> IntZeroDelaySource Then
                ' value is a raw zero_delay_path_internal code (0, 2 or 4), not the encoded
                ' feedback value; SetFeedbackPath doubles the low bits before assigning.
                apiRef.zero_delay_path_internal.SetBitFieldValue(value)
            End If
        End Set
    End Property
    Public Event ExtZeroDelaySourceMuxUpdated(ByVal selection As UInt16)
    'zero_delay_path_external
    Public Property ExtZeroDelaySource As UInt16
        Get
            Return ExternalZeroDelaySourceBitfieldValue
        End Get
        Set(ByVal value As UInt16)
            If value <> ExtZeroDelaySource Then
                ' value is the raw zero_delay_path_external code, the same as the low three bits
                ' of the encoded feedback value.
                apiRef.zero_delay_path_external.SetBitFieldValue(value)
            End If
        End Set
    End Property
#End Region

#Region "Loop Filter Bandpass Properties"
    ''' <summary>Readback display of the current loop bandwidth along with its unit.</summary>
    Public Property BandwidthDisplay As String = "0 Hz"
    Public Event BandwidthUpdated(ByVal bandwidth As Double)
    ''' <summary>
    ''' Raw bandwidth steps per displayed unit: raw 500000 reads as 0.5, and typing 0.5 writes
    ''' 500000.
    ''' </summary>
    Dim bandwidthToHzScale As Double = 1000000
    Public Property LBW As Double = 0
    Dim _lbwStr As String = "0"
    Public Property Bandwidth As String
        Get
            Return _lbwStr
        End Get
        Set(ByVal value As String)
            ' Text is parsed in displayed units and scaled to raw steps before the comparison;
            ' UpdateDivideValue then rounds it and clamps it to the field's range.
            Dim newBandwidth As Double = ExtractDivideValue(value, LBW / bandwidthToHzScale)
            newBandwidth *= bandwidthToHzScale
            If newBandwidth <> LBW Then UpdateDivideValue(newBandwidth, apiRef.bandwidth)
        End Set
    End Property
#End Region

#Region "Divider Properties"
    Public Property FracDivide As Double = 0
    Dim _fracStr As String = "0"
    Public Property Frac As String
        Get
            Return _fracStr
        End Get
        Set(ByVal value As String)
            ' Parsed text is written only if it differs from the last readback. The _fracStr that
            ' the getter shows changes only when FracDivideBitfield sees the new value.
            Dim divide As Double = ExtractDivideValue(value, FracDivide)
            If divide <> FracDivide Then UpdateDivideValue(divide, apiRef.buildout_frac)
        End Set
    End Property
    Public Property ModulusDivide As Double = 0
    Dim _modStr As String = "0"
    Public Property Modulus As String
        Get
            Return _modStr
        End Get
        Set(ByVal value As String)
            ' Same flow as Frac, against buildout_mod.
            Dim divide As Double = ExtractDivideValue(value, ModulusDivide)
            If divide <> ModulusDivide Then UpdateDivideValue(divide, apiRef.buildout_mod)
        End Set
    End Property
    Public Property PboFeedbackDivide As Double = 0
    Dim _nPboStr As String = "0"
    Public Property BuildoutN As String
        Get
            Return _nPboStr
        End Get
        Set(ByVal value As String)
            ' BuildoutN is entered as the divide itself; UpdateDivideValue subtracts the field's
            ' display offset, and PboFeedbackDivideBitfield adds 1 to the raw value on readback.
            Dim divide As Double = ExtractDivideValue(value, PboFeedbackDivide)
            If divide <> PboFeedbackDivide Then UpdateDivideValue(divide, apiRef.buildout_n)
        End Set
    End Property
    Public Property ZeroDelayFeedbackDivide As Double = 0
    Dim _nZdStr As String = "0"
    Public Property ZeroDelayN As String
        Get
            Return _nZdStr
        End Get
        Set(ByVal value As String)
            ' Same flow as BuildoutN, against zero_delay_n.
            Dim divide As Double = ExtractDivideValue(value, ZeroDelayFeedbackDivide)
            If divide <> ZeroDelayFeedbackDivide Then UpdateDivideValue(divide, apiRef.zero_delay_n)
        End Set
    End Property
    Public Event TotalDivideUpdated(ByVal Divide As Double)
    Dim _divide As Double = 1.0
    ''' <summary> Readback display of the profile's total feedback divider to show string format and units.</summary>
    Public Property TotalDivideDisplay As String = "/1"
    Public Property TotalDivide As Double
        Get
            Return _divide
        End Get
        Set(ByVal value As Double)
            ' Set only by CalcPboDivide and CalcZdDivide. FormatDivideDisplay builds the string
            ' the UI binds to.
            If value <> _divide Then
                _divide = value
                TotalDivideDisplay = FormatDivideDisplay(value)
                RaiseEvent TotalDivideUpdated(TotalDivide)
                NotifyPropertyChanged("TotalDivideDisplay")
            End If
        End Set
    End Property
    Public Property CascadeDivideDisplay As String = "/1"
    Public Event CascadeDivideUpdated(ByVal Divide As Double)
    Dim _cascadeDiv As Double = 0.0
    ''' <summary>
    ''' Integer part of the feedback divide: buildout N in PBO mode, zero-delay N otherwise. It
    ''' starts at 0, so the first nonzero N computed raises CascadeDivideUpdated.
    ''' </summary>
    Public Property CascadeDivide As Double
        Get
            Return _cascadeDiv
        End Get
        Set(ByVal value As Double)
            If value <> _cascadeDiv Then
                _cascadeDiv = value
                RaiseEvent CascadeDivideUpdated(value)
                CascadeDivideDisplay = FormatDivideDisplay(value)
                NotifyPropertyChanged("CascadeDivideDisplay")
            End If
        End Set
    End Property
#End Region

    Public Property isActive As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            If _isActive <> value Then
                _isActive = value
                NotifyPropertyChanged("isActive")
            End If
        End Set
    End Property
    Dim _isActive As Boolean

#End Region
#Region "Bit Field Properties"
    ''' <summary>
    ''' Cached copies of the last readback. Each handler compares against its copy and skips
    ''' repeated notifications unless ForceUpdate is set; the two N copies hold the raw value plus
    ''' one.
    ''' </summary>
    Public Property EnableBitfieldValue As UInt16
    Public Property ZeroDelayFeedbackDivideBitfieldValue As UInt64
    Public Property PboFeedbackDivideBitfieldValue As UInt64
    Public Property FracDivideBitfieldValue As UInt32
    Public Property ModulusDivideBitfieldValue As UInt32
    Public Property BandwidthBitfieldValue As UInt32
    Public Property LoopModeBitfieldValue As UInt16
    Public Property TagModeBitfieldValue As UInt16
    Public Property SourceBitfieldValue As UInt16
    Public Property InternalZeroDelaySourceBitfieldValue As UInt16
    Public Property ExternalZeroDelaySourceBitfieldValue As UInt16
#End Region
#Region "Property Bit Field Change Callbacks"
    Private Sub EnableBitfield(ByVal reg As Register)
        Dim data As UInt64 = apiRef.enable.BitField.Data
        If (EnableBitfieldValue <> data) Or ForceUpdate Then
            EnableBitfieldValue = data
            ' Enabled is true only for a raw value of exactly 1.
            Enabled = CDec(data) = 1
        End If
    End Sub
    Private Sub ZeroDelayFeedbackDivideBitfield(ByVal reg As Register)
        Dim data As UInt64 = apiRef.zero_delay_n.BitField.Data
        ' The field holds N minus one, so raw 99 gives a divide of 100. The comparison uses the
        ' adjusted value, matching what is cached.
        data = CDec(data) + 1
        If (ZeroDelayFeedbackDivideBitfieldValue <> data) Or ForceUpdate Then
            ZeroDelayFeedbackDivideBitfieldValue = data
            ZeroDelayFeedbackDivide = data
            _nZdStr = FormatEmbeddedDivide(data)
            NotifyPropertyChanged("ZeroDelayN")
            ' CalcZdDivide updates the totals only when the loop is not in PBO mode.
            CalcZdDivide()
        End If
    End Sub
    Private Sub PboFeedbackDivideBitfield(ByVal reg As Register)
        Dim data As UInt64 = apiRef.buildout_n.BitField.Data
        ' Same N-minus-one encoding as the zero-delay divider.
        data = CDec(data) + 1
        If (PboFeedbackDivideBitfieldValue <> data) Or ForceUpdate Then
            PboFeedbackDivideBitfieldValue = data
            PboFeedbackDivide = data
            _nPboStr = FormatEmbeddedDivide(data)
            NotifyPropertyChanged("BuildoutN")
            ' CalcPboDivide acts only in PBO mode; in other modes the new N is stored while the
            ' totals stay on the zero-delay divider.
            CalcPboDivide()
        End If
    End Sub
    Private Sub FracDivideBitfield(ByVal reg As Register)
        ' Fraction numerator, used without an offset.
        Dim data As UInt32 = apiRef.buildout_frac.BitField.Data
        If (FracDivideBitfieldValue <> data) Or ForceUpdate Then
            FracDivideBitfieldValue = data
            FracDivide = data
            _fracStr = FormatEmbeddedDivide(data)
            NotifyPropertyChanged("Frac")
            CalcPboDivide()
        End If
    End Sub
    Private Sub ModulusDivideBitfield(ByVal reg As Register)
        ' Modulus is also used as read; a readback of 0 makes CalcPboDivide drop the fraction.
        Dim data As UInt32 = apiRef.buildout_mod.BitField.Data
        If (ModulusDivideBitfieldValue <> data) Or ForceUpdate Then
            ModulusDivideBitfieldValue = data
            ModulusDivide = data
            _modStr = FormatEmbeddedDivide(data)
            NotifyPropertyChanged("Modulus")
            CalcPboDivide()
        End If
    End Sub
    Private Sub BandwidthBitfield(ByVal reg As Register)
        Dim data As UInt32 = apiRef.bandwidth.BitField.Data
        If (BandwidthBitfieldValue <> data) Or ForceUpdate Then
            BandwidthBitfieldValue = data
            ' Converted to Double before dividing so the fraction survives: raw 1500000 gives 1.5
            ' and BandwidthDisplay "1.5 Hz".
            Dim bw As Double = data
            bw = bw / bandwidthToHzScale
            _lbwStr = FormatBandwidth(bw)
            RaiseEvent BandwidthUpdated(bw)
            NotifyPropertyChanged("Bandwidth")
            ' Reads the Bandwidth getter, so _lbwStr has to be updated above first.
            BandwidthDisplay = Bandwidth & " Hz"
            NotifyPropertyChanged("BandwidthDisplay")
        End If
    End Sub
    Private Sub ConfigurationBitfields(ByVal reg As Register)
        Dim data As UInt16 = apiRef.loop_mode.BitField.Data
        If (LoopModeBitfieldValue <> data) Or ForceUpdate Then
            LoopModeBitfieldValue = data
            LoopMode = data
            Dim mode As String = ""
            If _loopModeNameDict.TryGetValue(data, mode) Then
                LoopModeDisplay = mode + " - "
            Else : LoopModeDisplay = ""
            End If
            NotifyPropertyChanged("LoopModeDisplay")
            ' Order matters: CalcLoopMode sets the mux selections that CalcFeedback reads to
            ' encode the feedback path.
            CalcDivide()
            CalcLoopMode()
            CalcFeedback()
        End If
        ' tag_mode has no handler of its own, so it is checked every time this handler runs,
        ' whether or not loop_mode changed; with HasTags false it is never read.
        If HasTags Then
            data = apiRef.tag_mode.BitField.Data
            If (TagModeBitfieldValue <> data) Or ForceUpdate Then
                TagModeBitfieldValue = data
                TagMode = data
                Dim mode As String = ""
                If _tagModeNameDict.TryGetValue(data, mode) Then
                    TagModeDisplay = mode + " - "
                Else : TagModeDisplay = ""
                End If
                NotifyPropertyChanged("TagModeDisplay")
            End If
        End If
    End Sub
    Private Sub SourceBitfield(ByVal reg As Register)
        Dim data As UInt16 = apiRef.source_path.BitField.Data
        If (SourceBitfieldValue <> data) Or ForceUpdate Then
            SourceBitfieldValue = data
            RaiseEvent SourceChanged(data)
            NotifyPropertyChanged("Source")
            Dim sel As String = ""
            If _sourceNameDict.TryGetValue(data, sel) Then
                SourceDisplay = sel & " - "
            Else : SourceDisplay = ""
            End If
            NotifyPropertyChanged("SourceDisplay")
        End If
    End Sub
    Private Sub ExternalZeroDelaySourceBitfield(ByVal reg As Register)
        Dim data As UInt16 = apiRef.zero_delay_path_external.BitField.Data
        Dim internalData As UInt16 = apiRef.zero_delay_path_internal.BitField.Data
        ' The internal zero-delay path shares this register and has no callback in
        ' ConfigureEventDictionary, so a change to either path is picked up here before the
        ' feedback readback is rebuilt.
        If (ExternalZeroDelaySourceBitfieldValue <> data) Or (InternalZeroDelaySourceBitfieldValue <> internalData) Or ForceUpdate Then
            ExternalZeroDelaySourceBitfieldValue = data
            ' ExtZeroDelaySource reads the value cached just above, so the event carries the new
            ' code.
            RaiseEvent ExtZeroDelaySourceMuxUpdated(ExtZeroDelaySource)
            ' Cached before CalcIntZdFeedback, whose IntZeroDelaySource getter reads this value.
            InternalZeroDelaySourceBitfieldValue = internalData
            CalcIntZdFeedback()
            CalcFeedback()
        End If
    End Sub
#End Region

#Region "Master Logic Block"
    ''' <summary>
    ''' In PBO mode the total is N + Frac / Modulus: N 100, Frac 1 and Modulus 4 give 100.25, while
    ''' CascadeDivide stays at the integer N, 100. A Modulus of 0 drops the fraction instead of
    ''' dividing by zero.
    ''' </summary>
    Protected Sub CalcPboDivide()
        If LoopMode = LoopModeType.Pbo Then
            If ModulusDivide <> 0 Then
                TotalDivide = PboFeedbackDivide + FracDivide / ModulusDivide
            Else
                TotalDivide = PboFeedbackDivide
            End If
            CascadeDivide = PboFeedbackDivide
        End If
    End Sub
    ''' <summary>
    ''' Every mode other than PBO (IntZd, ExtZd and code 2) uses the zero-delay N for both divides.
    ''' </summary>
    Protected Sub CalcZdDivide()
        If LoopMode <> LoopModeType.Pbo Then
            TotalDivide = ZeroDelayFeedbackDivide
            CascadeDivide = ZeroDelayFeedbackDivide
        End If
    End Sub
    ''' <summary>
    ''' Called after a loop-mode change so that TotalDivide switches to the divider of the new mode.
    ''' </summary>
    Protected Sub CalcDivide()
        If LoopMode = LoopModeType.Pbo Then
            CalcPboDivide()
        Else
            CalcZdDivide()
        End If
    End Sub
    ''' <summary>
    ''' Derives the mux selections from loop_mode readback by assigning the Selection properties
    ''' directly; setting HitlessMux or ZeroDelayModeMux instead would write loop_mode back to the
    ''' device.
    ''' </summary>
    Protected Sub CalcLoopMode()
        If LoopMode = LoopModeType.ExtZd Then
            ZeroDelayModeMuxSelection = ZDMuxType.External
            RaiseEvent TagFeedbackMuxUpdated(FeedbackTagMuxPath.ExtZd)
        Else
            ZeroDelayModeMuxSelection = ZDMuxType.Internal
            ' Even codes (0 for PBO, and 2) select the buildout path; the odd code 1 selects
            ' internal zero delay.
            If (LoopMode Mod 2) = 0 Then
                HitlessMuxSelection = ModeMuxType.Pbo
                RaiseEvent TagFeedbackMuxUpdated(FeedbackTagMuxPath.Pbo)
            Else
                HitlessMuxSelection = ModeMuxType.IntZd
                RaiseEvent TagFeedbackMuxUpdated(FeedbackTagMuxPath.IntZd)
            End If
            ' Raised only in internal modes; in external mode HitlessMuxSelection keeps its
            ' previous value, which SetZdTypeMux later restores.
            RaiseEvent HitlessMuxUpdated(HitlessMuxSelection)
        End If
        RaiseEvent ZeroDelayModeMuxUpdated(ZeroDelayModeMuxSelection)
    End Sub
    Protected Sub CalcIntZdFeedback()
        ' Turns the raw internal code back into an output position, so 0, 2 and 4 become 0, 1 and
        ' 2. The / operator divides as Double, and the result is narrowed to UInt16 for the event.
        RaiseEvent IntZeroDelaySourceMuxUpdated(IntZeroDelaySource / 2)
    End Sub
    ''' <summary>
    ''' Encodes the active feedback path from the current selections and cached path codes: external
    ''' with RefB (2) gives 18, internal with OutC (4) gives 10, and PBO gives 0.
    ''' </summary>
    Protected Sub CalcFeedback()
        If (ZeroDelayModeMuxSelection = ZDMuxType.External) Then
            FeedbackPathValue = GetExtFeedbackIndex(ExtZeroDelaySource)
        ElseIf (HitlessMuxSelection = ModeMuxType.IntZd) Then
            FeedbackPathValue = GetIntFeedbackIndex(IntZeroDelaySource)
        Else
            FeedbackPathValue = 0
        End If
        NotifyPropertyChanged("FeedbackPath")
        Dim sel As String = ""
        If _feedbackNameDict.TryGetValue(FeedbackPathValue, sel) Then
            FeedbackDisplay = sel & " - "
        Else : FeedbackDisplay = ""
        End If
        NotifyPropertyChanged("FeedbackDisplay")
    End Sub

    ''' <summary>
    ''' Decodes an encoded choice into writes. 18 writes external path 2 and sets the top mux to
    ''' External (loop_mode 3); 10 writes internal path 4 and the hitless mux IntZd (loop_mode 1); 0
    ''' selects PBO (loop_mode 0). The external flag is tested first, so a value with both flag bits
    ''' set counts as external.
    ''' </summary>
    Protected Sub SetFeedbackPath(ByVal value As UInt16)
        ''need to translate feedbackSelection for external feedback inputs to underlying mux ddecoding
        If (value And FeedbackPathMask.ExtZd) = FeedbackPathMask.ExtZd Then
            ExtZeroDelaySource = GetFeedbackIndex(value)
            ZeroDelayModeMux = ZDMuxType.External
            ' Returns early so the Internal assignment below cannot undo the External mode just
            ' set.
            Return
        ElseIf (value And FeedbackPathMask.IntZd) = FeedbackPathMask.IntZd Then
            IntZeroDelaySource = GetFeedbackIndex(value) * 2
            HitlessMux = ModeMuxType.IntZd
        Else : HitlessMux = ModeMuxType.Pbo
        End If
        ' Writes only if the top mux was External; SetZdTypeMux then calls SetHitless again with
        ' the new hitless choice.
        ZeroDelayModeMux = ZDMuxType.Internal
    End Sub
#End Region
#End Region

End Class
