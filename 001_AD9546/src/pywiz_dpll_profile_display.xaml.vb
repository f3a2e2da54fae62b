' Shows and edits the settings of one profile on one channel, selected by Index and Channel, as a
' user control built on base_pywiz. InitOutputParams binds device bitfields, InitInputParams
' creates the editable wizard inputs, InitDisplayParams reuses those inputs and adds read-only
' values, and InitCollections fills the dropdown lists from each bitfield's allowed values. Each
' output getter reads its bitfield and several also copy the result into the matching input, so
' refreshing a binding also refreshes the wizard input. Index and Channel must be set before
' InitOutputParams runs, and InitCollections needs the bitfield params that InitOutputParams
' creates.
Imports System.Collections.ObjectModel
Imports DortaTor.Memory.BitFields

Public Class pywiz_dpll_profile_display
    Inherits base_pywiz

    ' user settings
    Private _index As UInt16 = 0 ' profile index
    Private _ch As UInt16 = 0 ' channel index
    ''' <summary>
    ''' Filled by InitCollections with the names from TopRef._sourceNameDict that the source
    ''' bitfield allows.
    ''' </summary>
    Private _sourceItems = New ObservableCollection(Of KeyValuePair(Of UInt16, String))
    Private _tagModeItems = New ObservableCollection(Of EnumUISettingsItem)
    Private _feedbackIntItems = New ObservableCollection(Of KeyValuePair(Of UInt16, String))
    Private _feedbackExtItems = New ObservableCollection(Of KeyValuePair(Of UInt16, String))
    ''' <summary>
    ''' Assigned in InitOutputParams and stay Nothing until it runs, so getters that use them must
    ''' not run earlier.
    ''' </summary>
    Private enableParam As pyWizBitfieldParam
    Private sourceParam As pyWizBitfieldParam
    Private feedbackIntParam As pyWizBitfieldParam
    Private feedbackExtParam As pyWizBitfieldParam
    Private nDivZdParam As pyWizBitfieldParam
    Private nDivPboParam As pyWizBitfieldParam
    Private fracParam As pyWizBitfieldParam
    Private modParam As pyWizBitfieldParam
    Private bandwidthParam As pyWizBitfieldParam
    Private loopModeParam As pyWizBitfieldParam
    Private tagModeParam As pyWizBitfieldParam
    Private subFbTagsParam As pyWizBitfieldParam
    Private subRefTagsParam As pyWizBitfieldParam
    ''' <summary>
    ''' Replaced in InitDisplayParams by params with their real method names; the getters Fdpd,
    ''' FtdcIn and FtdcFb read whichever object is held at the time.
    ''' </summary>
    Private fdpdDisplay As New pyWizInputParam(wizObj, "Temp", "0")
    Private ftdcInDisplay As New pyWizInputParam(wizObj, "Temp", "0")
    Private ftdcFbDisplay As New pyWizInputParam(wizObj, "Temp", "0")
    ''' <summary>
    ''' Replaced in InitInputParams; the getters and setters below work on the replacing objects.
    ''' </summary>
    Private input_lbw As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_enable As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_mode As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_tagMode As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_source As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_feedback As New pyWizInputParam(wizObj, "Temp", "0")
    ''' <summary>
    ''' Recomputed each time the TagMode getter runs.
    ''' </summary>
    Public Property IsTaggedFeedback As Boolean = False
    Public Property IsTaggedReference As Boolean = False
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _children.Add(InputBandwidth.Name, InputBandwidth)

    End Sub
    ''' <summary>
    ''' Each bitfield is keyed by its Method string, which matches a property name on this control,
    ''' so NotifyPropertyChanged with that string makes bindings re-read the getter; renaming one
    ''' side alone breaks that link. The base call comes last so it sees all entries.
    ''' </summary>
    Protected Overrides Sub InitOutputParams()
        Dim param As pyWizBitfieldParam

        param = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).profile(_index).enable, wizObj, "Enable")
        _output_params.Add(param.Method, param)
        enableParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).profile(_index).source_path, wizObj, "InputSourceOutput")
        _output_params.Add(param.Method, param)
        sourceParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).profile(_index).zero_delay_path_internal, wizObj, "IntFeedbackSourceOutput")
        _output_params.Add(param.Method, param)
        feedbackIntParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).profile(_index).zero_delay_path_external, wizObj, "ExtFeedbackSourceOutput")
        _output_params.Add(param.Method, param)
        feedbackExtParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).profile(_index).zero_delay_n, wizObj, "FeedbackDivideZeroDelay")
        _output_params.Add(param.Method, param)
        nDivZdParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).profile(_index).buildout_n, wizObj, "FeedbackDivideBuildout")
        _output_params.Add(param.Method, param)
        nDivPboParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).profile(_index).buildout_frac, wizObj, "FracDivide")
        _output_params.Add(param.Method, param)
        fracParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).profile(_index).buildout_mod, wizObj, "Modulus")
        _output_params.Add(param.Method, param)
        modParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).profile(_index).bandwidth, wizObj, "BandwidthOutput")
        _output_params.Add(param.Method, param)
        bandwidthParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).profile(_index).loop_mode, wizObj, "LoopMode")
        _output_params.Add(param.Method, param)
        loopModeParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).profile(_index).tag_mode, wizObj, "TagMode")
        _output_params.Add(param.Method, param)
        tagModeParam = param

        MyBase.InitOutputParams()

    End Sub

    Protected Overrides Sub InitInputParams()
        Dim param As pyWizInputParam

        ' Enable, tag mode, bandwidth, source and feedback set OverWritesInput, while
        ' OperatingMode does not; source and feedback are also marked IsSilent.
        param = New pyWizInputParam(wizObj, "EnableInput", "0")
        param.OverWritesInput = True
        _input_params.Add(param.Method, param)
        input_enable = param

        param = New pyWizInputParam(wizObj, "OperatingMode", "0")
        _input_params.Add(param.Method, param)
        input_mode = param

        param = New pyWizInputParam(wizObj, "TagModeInput", "0")
        param.OverWritesInput = True
        _input_params.Add(param.Method, param)
        input_tagMode = param

        ' The default comes from the InputBandwidth child, so the child must be built by
        ' InitializeComponent before this runs.
        param = New pyWizInputParam(wizObj, "Bandwidth", InputBandwidth._default, False)
        param.OverWritesInput = True
        _input_params.Add(param.Method, param)
        input_lbw = param

        param = New pyWizInputParam(wizObj, "InputSource", "0")
        param.OverWritesInput = True
        param.IsSilent = True
        _input_params.Add(param.Method, param)
        input_source = param

        param = New pyWizInputParam(wizObj, "FeedbackSource", "0")
        param.OverWritesInput = True
        param.IsSilent = True
        _input_params.Add(param.Method, param)
        input_feedback = param


        MyBase.InitInputParams()

    End Sub

    Protected Overrides Sub InitDisplayParams()
        Dim param As pyWizInputParam

        ' Display params share the same objects as the inputs, looked up by the Method strings
        ' used in InitInputParams, so those names must match exactly.
        param = _input_params.Item("EnableInput")
        _display_params.Add(param.Method, param)

        param = _input_params.Item("OperatingMode")
        _display_params.Add(param.Method, param)

        param = _input_params.Item("TagModeInput")
        _display_params.Add(param.Method, param)

        param = _input_params.Item("Bandwidth")
        _display_params.Add(param.Method, param)

        param = _input_params.Item("InputSource")
        _display_params.Add(param.Method, param)

        param = _input_params.Item("FeedbackSource")
        _display_params.Add(param.Method, param)

        ' These three values exist only for display and are read through the Fdpd, FtdcIn and
        ' FtdcFb properties.
        param = New pyWizInputParam(wizObj, "Fdpd", "0")
        param.IsSilent = True
        _display_params.Add(param.Method, param)
        fdpdDisplay = param

        param = New pyWizInputParam(wizObj, "FtdcIn", "0")
        param.IsSilent = True
        _display_params.Add(param.Method, param)
        ftdcInDisplay = param

        param = New pyWizInputParam(wizObj, "FtdcFb", "0")
        param.IsSilent = True
        _display_params.Add(param.Method, param)
        ftdcFbDisplay = param

        MyBase.InitDisplayParams()

    End Sub

    Protected Overrides Sub InitCollections()
        ' Keeps only the names whose key equals an allowed bitfield value, in dictionary order; a
        ' key matching two items would be added twice.
        Dim settings As EnumUISettings = sourceParam.BitField.UISettings
        ' sources
        For Each namePair In TopRef._sourceNameDict
            For Each item In settings.Items
                If namePair.Key = item.Value Then
                    _sourceItems.Add(namePair)
                End If
            Next
        Next
        NotifyPropertyChanged("InputSourcesList")

        settings = tagModeParam.BitField.UISettings
        ' Tag Modes
        _tagModeItems = settings.Items
        NotifyPropertyChanged("TagModesList")

        ' internal feedback
        settings = feedbackIntParam.BitField.UISettings
        For Each item In settings.Items
            ' Builds display names from the bitfield's own names: for example "OUT1P" becomes
            ' "Out1". TrimEnd strips every trailing P, not just one.
            _feedbackIntItems.Add(New KeyValuePair(Of UInt16, String)(item.Value, item.DisplayName.Replace("OUT", "Out").TrimEnd("P"c)))
        Next
        NotifyPropertyChanged("InternalFeedbackSourcesList")

        ' external feedback
        settings = feedbackExtParam.BitField.UISettings
        ' Filtered the same way as the input sources, but against TopRef._extFbNameDict.
        For Each namePair In TopRef._extFbNameDict
            For Each item In settings.Items
                If namePair.Key = item.Value Then
                    _feedbackExtItems.Add(namePair)
                End If
            Next
        Next
        NotifyPropertyChanged("ExternalFeedbackSourcesList")


        MyBase.InitCollections()

    End Sub

    ''' <summary>
    ''' Declare a "SyncInputParameters" sub that ties our local inputs to the underlying parameters
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub SyncInputParameters()
        ' The base sync runs first so that input_enable holds the current wizard value before it
        ' is read.
        MyBase.SyncInputParameters()

        ' Goes through the Enable setter, which writes input_enable back and raises EnableChanged.
        ' _int2boolDict.Item throws if the value is not one of its keys.
        EnableInput = _int2boolDict.Item(input_enable.Value)
        UpdateWizBitfieldParam(enableParam)

        ' Re-reading these getters copies the bitfield values into input_mode, input_source and
        ' input_feedback, and TagMode also recomputes the tag flags.
        Dim refreshProperties() = {"LoopMode",
                                   "TagMode",
                                   "InputSourceOutput",
                                   "IntFeedbackSourceOutput",
                                   "ExtFeedbackSourceOutput"}
        For Each propertyName In refreshProperties
            NotifyPropertyChanged(propertyName)
        Next

    End Sub

    ''' <summary>
    ''' Wizard to child direction; the overload below handles child to wizard.
    ''' </summary>
    Public Sub SyncBandwidth()
        ' Purpose: Sub that when getting called, will advanced our local property to the
        '           newly updated value from within pywiz_number_input. 
        ReadWizInputParam(input_lbw)
        InputBandwidth.Input = Bandwidth
    End Sub

    Public Overrides Sub LoadOutputParameters()
        ' When disabled, the enable bitfield is loaded explicitly before the base load.
        If Not Me.Enable Then
            enableParam.Load()
        End If
        MyBase.LoadOutputParameters()
    End Sub

    Public Property Index() As UInt16
        Get
            Return _index
        End Get
        Set(ByVal value As UInt16)
            _index = value
        End Set
    End Property

    Public Property Channel() As UInt16
        Get
            Return _ch
        End Get
        Set(ByVal value As UInt16)
            _ch = value
        End Set
    End Property


    Public Event EnableChanged()

    ''' <summary>
    ''' Raised by the child bandwidth control; it pushes the child's value into the wizard input.
    ''' </summary>
    Protected Sub SyncBandwidth(ByVal valueRef As String) Handles InputBandwidth.Sync
        input_lbw.Value = valueRef
        UpdateWizInputParam(input_lbw)
    End Sub


    'PUBLIC PROPERTIES

    Public Property EnableInput() As Boolean
        Get
            Return Me.Enable
        End Get
        Set(ByVal value As Boolean)
            Me.Enable = value
        End Set
    End Property

    Public Overrides Property Enable() As Boolean
        Get
            ' Assigns to the function-name variable. VB And does not short-circuit, so
            ' EnableOutput is always read, which also mirrors the bitfield into input_enable once
            ' _initialized is set.
            Enable = MyBase.Enable And _int2boolDict.Item(EnableOutput)
            If Enable Then
                ' Set only once the profile is enabled; nothing in this getter clears it.
                ObjInitialized = True
            End If
            Return Enable
        End Get
        Set(value As Boolean)
            ' Writes only the wizard input and not MyBase.Enable, then notifies "Enable", the
            ' enable bitfield's Method name, so bindings re-read the combined getter.
            input_enable.Value = _bool2intDict(value)
            UpdateWizInputParam(input_enable)
            NotifyPropertyChanged(enableParam.Method)
            RaiseEvent EnableChanged()
        End Set
    End Property

    Public Property OperatingMode() As UInt16
        Get
            ' Convert.ToUInt16 throws if the stored value is not a number between 0 and 65535.
            Return Convert.ToUInt16(input_mode.Value)
        End Get
        Set(ByVal value As UInt16)
            input_mode.Value = value.ToString
            UpdateWizInputParam(input_mode)
        End Set
    End Property

    Public Property Bandwidth() As String
        Get
            ' Reads BufferedValue while the setter writes Value, so a read right after a set may
            ' not show the new value.
            Return input_lbw.BufferedValue
        End Get
        Set(ByVal value As String)
            input_lbw.Value = value
            UpdateWizInputParam(input_lbw)
        End Set
    End Property

    Public ReadOnly Property EnableOutput() As String
        Get
            Dim output As String
            output = OutputReturn(enableParam)
            ' Before initialization the input keeps its starting "0" and is not overwritten by
            ' early binding reads.
            If _initialized Then
                input_enable.Value = output
            End If
            Return output
        End Get
    End Property

    Public ReadOnly Property InputSourceOutput() As String
        Get
            Dim output As String
            output = OutputReturn(sourceParam)
            ' Every read copies the bitfield into the source input, with no _initialized check.
            input_source.Value = output
            Return output
        End Get
    End Property

    Public ReadOnly Property IntFeedbackSourceOutput() As String
        Get
            Dim output As String
            output = OutputReturn(feedbackIntParam)
            ' The internal and external feedback getters both write input_feedback, so whichever
            ' was read last wins.
            input_feedback.Value = output
            Return output
        End Get
    End Property

    Public ReadOnly Property ExtFeedbackSourceOutput() As String
        Get
            Dim output As String
            output = OutputReturn(feedbackExtParam)
            input_feedback.Value = output
            Return output
        End Get
    End Property

    Public ReadOnly Property FeedbackDivideZeroDelay() As String
        Get
            Return OutputReturn(nDivZdParam)
        End Get
    End Property

    Public ReadOnly Property FeedbackDivideBuildout() As String
        Get
            Return OutputReturn(nDivPboParam)
        End Get
    End Property

    Public ReadOnly Property FracDivide() As String
        Get
            Return OutputReturn(fracParam)
        End Get
    End Property

    Public ReadOnly Property Modulus() As String
        Get
            Return OutputReturn(modParam)
        End Get
    End Property

    Public ReadOnly Property BandwidthOutput() As String
        Get
            Return OutputReturn(bandwidthParam)
        End Get
    End Property

    Public ReadOnly Property LoopMode() As String
        Get
            Dim output As String = OutputReturn(loopModeParam)
            ' Mirrors the loop mode bitfield into the OperatingMode input, so OperatingMode
            ' reflects the device after this getter runs.
            input_mode.Value = output
            Return output
        End Get
    End Property

    Public ReadOnly Property TagMode() As String
        Get
            Dim output As String = OutputReturn(tagModeParam)
            ' Throws if the bitfield output is not numeric. Traced: 0 sets neither flag, 1 sets
            ' reference only, 2 sets feedback only, and 3 or more sets both.
            Dim intOutput As UInt16 = Convert.ToUInt16(output)
            IsTaggedFeedback = intOutput > 1
            IsTaggedReference = intOutput > 2 Or intOutput = 1
            ' Explicit notifications are needed because auto-properties do not raise change events
            ' themselves.
            NotifyPropertyChanged("IsTaggedFeedback")
            NotifyPropertyChanged("IsTaggedReference")
            Return output
        End Get
    End Property


    Public ReadOnly Property Fdpd() As String
        Get
            ' Shows the buffered value of the display-only param.
            Return fdpdDisplay.BufferedValue
        End Get
    End Property

    Public ReadOnly Property FtdcIn() As String
        Get
            Return ftdcInDisplay.BufferedValue
        End Get
    End Property

    Public ReadOnly Property FtdcFb() As String
        Get
            Return ftdcFbDisplay.BufferedValue
        End Get
    End Property

    Public ReadOnly Property InputSourcesList() As ObservableCollection(Of KeyValuePair(Of UInt16, String))
        Get
            ' Filled once by InitCollections; nothing else in this class changes it.
            Return _sourceItems
        End Get
    End Property

    Public ReadOnly Property InternalFeedbackSourcesList() As ObservableCollection(Of KeyValuePair(Of UInt16, String))
        Get
            Return _feedbackIntItems
        End Get
    End Property

    Public ReadOnly Property ExternalFeedbackSourcesList() As ObservableCollection(Of KeyValuePair(Of UInt16, String))
        Get
            Return _feedbackExtItems
        End Get
    End Property

    Public ReadOnly Property TagModesList() As ObservableCollection(Of EnumUISettingsItem)
        Get
            ' Holds the object assigned in InitCollections, not the one created with the field.
            Return _tagModeItems
        End Get
    End Property
End Class
