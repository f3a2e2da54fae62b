''' <summary>
''' Configures the tag ratio of one auxiliary NCO, selected by Index, and passes the user frequency
''' to a tag manager. InitOutputParams registers the tag_ratio bitfield, exposed as Ratio.
''' InitInputParams registers the Freq and Enable inputs, and Freq is fed by the InputFrequency
''' child's Sync event. SetManager must be called before LoadOutputParameters runs enabled without a
''' local error, since that load writes Manager.UserFreq; pywiz_auxnco calls it from its own
''' InitInputParams. When the panel is disabled, only ratioParam is loaded ahead of the base load.
''' Enable ANDs the base Enable with the buffered value, and an unmapped value reads as False.
''' </summary>
Public Class pywiz_auxnco_tag : Inherits base_pywiz

    Private _index As UInt16 = 0

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _children.Add(Me.InputFrequency.Name, Me.InputFrequency)

    End Sub
    Private Manager As AuxNcoTagManager
    Private ratioParam As pyWizBitfieldParam

    Protected Overrides Sub InitOutputParams()
        Dim param As pyWizBitfieldParam

        param = New pyWizBitfieldParam(Me, _apiRef.aux_nco(_index).tag_ratio, wizObj, "Ratio")
        _output_params.Add(param.Method, param)
        ratioParam = param

        MyBase.InitOutputParams()
    End Sub

    Private input_freq As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_enable As New pyWizInputParam(wizObj, "Temp", "0")

    Protected Overrides Sub InitInputParams()
        Dim param As pyWizInputParam

        param = New pyWizInputParam(wizObj, "Freq", InputFrequency._default, False)
        _input_params.Add(param.Method, param)
        input_freq = param

        param = New pyWizInputParam(wizObj, "Enable", "0")
        _input_params.Add(param.Method, param)
        input_enable = param
        MyBase.InitInputParams()
    End Sub

    Public Sub SetManager(ByRef mgmt As AuxNcoTagManager)
        Manager = mgmt

    End Sub

    Public Overrides Sub LoadOutputParameters()
        If Enable = False Then
            ratioParam.Load()
        End If

        MyBase.LoadOutputParameters()
        If LocalError = False And Enable = True Then
            Manager.UserFreq = input_freq.BufferedValue
        End If
    End Sub
    Public Property Index() As UInt16
        Get
            Return _index
        End Get
        Set(ByVal value As UInt16)
            _index = value
        End Set
    End Property
    Protected Sub SyncFrequency(valueRef As String) Handles InputFrequency.Sync
        input_freq.Value = valueRef
        UpdateWizInputParam(input_freq)
    End Sub

    Public Overrides Property Enable As Boolean
        Get
            Dim boolReturn As Boolean
            boolReturn = MyBase.Enable
            Try
                boolReturn = boolReturn And _int2boolDict(input_enable.BufferedValue)
            Catch ex As KeyNotFoundException
                boolReturn = False
            End Try
            Return boolReturn
        End Get
        Set(value As Boolean)
            input_enable.Value = _bool2intDict(value)
            UpdateWizInputParam(input_enable)
        End Set
    End Property

    Public ReadOnly Property Ratio As String
        Get
            Return OutputReturn(ratioParam)
        End Get
    End Property


End Class
