''' <summary>
''' Code-behind for one clock output block. The user's frequency, enable flag and source are kept as
''' wizard input parameters, and the divide, half-divide, driver power-down and clock-two enable
''' come back as device bitfields chosen by channel and output index. Enabling or disabling the
''' output also drives an optional modulator, which is added only when feedback tags are present;
''' without it, index, channel and enable changes stop at this block.
''' </summary>
Class pywiz_output
    Inherits base_pywiz

    ''' <summary>
    ''' Output number within the channel. It selects every second divider and one of three clock-two
    ''' registers, so both it and _ch must be set before InitOutputParams runs.
    ''' </summary>
    Private _index As UInt16 = 0
    Private _ch As UInt16 = 0

    '   Initalize block controls
    Private outdivParam As pyWizBitfieldParam
    Private halfdivParam As pyWizBitfieldParam
    Private pdParam As pyWizBitfieldParam
    Private clockTwoParam As pyWizBitfieldParam

    Private input_freq As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")
    Private input_enable As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")
    Private input_source As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")

    Sub New()
        ' HasModulator is True while InitializeComponent runs, so any Index or Channel set during
        ' that call also reaches Modulator; the check below then settles the final value.
        HasModulator = True

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        '   Load the Block Controls by Key
        _children.Add(InputFrequency.Name, InputFrequency)
        If HasFeedbackTags() Then
            HasModulator = True
            _children.Add(Modulator.Name, Modulator)
        Else
            Modulator.Visibility = Windows.Visibility.Collapsed
            HasModulator = False
        End If

    End Sub

    Public Overrides Sub SyncInputParameters()
        MyBase.SyncInputParameters()

        ' Assigning Enable to itself reruns the setter after syncing, so the modulator and the
        ' top-level notification follow the synced flag.
        Me.Enable = Me.Enable

    End Sub

    Protected Overrides Sub InitOutputParams()
        ' Outputs use even dividers only: index 0 binds divider 0, index 1 binds divider 2 and
        ' index 2 binds divider 4.
        Dim _paramRef As pyWizBitfieldParam
        '   Declare and set the device output params
        _paramRef = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).distribution.divider(_index * 2).divide, wizObj, "OutputDivide")
        _output_params.Add(_paramRef.Method, _paramRef)
        outdivParam = _paramRef

        _paramRef = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).distribution.divider(_index * 2).half_divide, wizObj, "HalfDivide")
        _output_params.Add(_paramRef.Method, _paramRef)
        halfdivParam = _paramRef

        _paramRef = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).distribution.divider(_index * 2).dist_ctrl_drv_a_pd, wizObj, "PowerDown")
        _output_params.Add(_paramRef.Method, _paramRef)
        pdParam = _paramRef

        Dim _regRef As BitFieldContainer
        ' Index 0 maps to clk2_en_a and index 1 to clk2_en_b; every other index falls through to
        ' clk2_en_c.
        If _index = 0 Then
            _regRef = _apiRef.channel(_ch).distribution.clk2_en_a
        ElseIf _index = 1 Then
            _regRef = _apiRef.channel(_ch).distribution.clk2_en_b
        Else
            _regRef = _apiRef.channel(_ch).distribution.clk2_en_c
        End If

        _paramRef = New pyWizBitfieldParam(Me, _regRef, wizObj, "ClockTwo")
        _output_params.Add(_paramRef.Method, _paramRef)
        clockTwoParam = _paramRef

    End Sub

    Protected Overrides Sub InitInputParams()
        '   Declare and set the device input params
        Dim ip As pyWizInputParam = New pyWizInputParam(wizObj, "Freq", InputFrequency._default, False)
        _input_params.Add(ip.Method, ip)
        input_freq = ip

        ip = New pyWizInputParam(wizObj, "Enable", "0")
        _input_params.Add(ip.Method, ip)
        input_enable = ip

        ip = New pyWizInputParam(wizObj, "Source", "0")
        _input_params.Add(ip.Method, ip)
        input_source = ip

    End Sub

    Public Overrides Sub LoadOutputParameters()
        ' A disabled output loads its power-down field explicitly before the base loads the
        ' remaining outputs.
        If Not Enable Then
            pdParam.Load()
        End If

        MyBase.LoadOutputParameters()
    End Sub

    Private _HasModulator As Boolean
    Public Property HasModulator() As Boolean
        Get
            Return _HasModulator
        End Get
        Set(ByVal value As Boolean)
            _HasModulator = value

        End Set
    End Property
    Property Index() As UInt16
        Get
            Return Me._index
        End Get
        Set(ByVal value As UInt16)
            Me._index = value
            ' Index and Channel are forwarded to the modulator only when this block has one.
            If HasModulator Then
                Modulator.Index = value
            End If
        End Set
    End Property
    Property Channel() As UInt16
        Get
            Return Me._ch
        End Get
        Set(ByVal value As UInt16)
            Me._ch = value
            If HasModulator Then
                Modulator.Channel = value
            End If
        End Set
    End Property

    '   Frequency Controls
    Protected Sub SyncFrequency(ByVal valueRef As String) Handles InputFrequency.Sync
        input_freq.Value = valueRef
        Me.UpdateWizInputParam(input_freq)
    End Sub

    '   Enable Controls
    Public Overrides Property Enable() As Boolean
        Get
            Dim retVal As Boolean
            Try
                ' Unlike the aux reference block, enable comes from the buffered flag alone; a
                ' value missing from the map reads as disabled.
                retVal = _int2boolDict(Me.input_enable.BufferedValue)
            Catch ex As KeyNotFoundException
                retVal = False
            End Try
            Return retVal
        End Get
        Set(ByVal value As Boolean)
            Me.input_enable.Value = Me._bool2intDict(value)
            UpdateWizInputParam(Me.input_enable)
            ' Rereads the stored flag so the modulator uses what the getter reports.
            value = Me.Enable
            If HasModulator Then
                ' Disabling switches the modulator off as well as forcing it disabled, while
                ' enabling only lifts the force and leaves the modulator's own enable as it was.
                If Not value Then
                    Me.Modulator.Enable = False
                End If
                Me.Modulator.ForceDisable = Not value

            End If
            TopRef.NotifyPropertyChanged(Me.Name & "Enable")
        End Set
    End Property

    '   Source Controls
    Property Source() As UInt16
        Get
            Return Convert.ToUInt16(Me.input_source.BufferedValue)
        End Get
        Set(ByVal value As UInt16)
            ' The source number is stored as its decimal string and read back through
            ' Convert.ToUInt16.
            Me.input_source.Value = value.ToString
            UpdateWizInputParam(Me.input_source)
        End Set
    End Property

    '   Output Controls
    ReadOnly Property OutputDivide() As String
        Get
            Return Me.OutputReturn(outdivParam)
        End Get
    End Property
    ReadOnly Property HalfDivide() As String
        Get
            Return Me.OutputReturn(halfdivParam)
        End Get
    End Property
    ReadOnly Property PowerDown() As String
        Get
            Return Me.OutputReturn(pdParam)
        End Get
    End Property

    ReadOnly Property ClockTwo() As String
        Get
            Return Me.OutputReturn(clockTwoParam)
        End Get
    End Property

End Class
