' Drives one demodulator page, chosen by Index. It binds the enable and band bitfields from the
' API reference tree as output parameters, and it keeps frequency and enable as wizard input
' parameters. The InputFrequency child pushes its value in through SyncFrequency. On a load that
' succeeds while enabled, the buffered frequency is handed to the DemodulatorManager given in
' SetManager.
Imports System.Windows.Threading
Public Class pywiz_demodulator
    Inherits base_pywiz

    Private _index As UInt16 = 0

    Private Manager As DemodulatorManager

    Private enableParam As pyWizBitfieldParam
    Private bandParam As pyWizBitfieldParam

    ''' <summary>
    ''' These are placeholders, so the fields are not Nothing before InitInputParams replaces them
    ''' with the registered parameters.
    ''' </summary>
    Private input_freq As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_enable As New pyWizInputParam(wizObj, "Temp", "0")

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _children.Add(InputFrequency.Name, InputFrequency)

    End Sub

    Protected Overrides Sub InitOutputParams()

        Dim param As pyWizBitfieldParam

        ' Keeps bit 1 of the index. Indices 0 and 1 give 0, and 2 and 3 give 2.
        Dim bandRefIndex As UInt16 = (_index And 2)

        ' Index must be set before this runs. The enable bit comes from refs(_index), but the band
        ' comes from refs(bandRefIndex). For example, index 3 reads enable from ref 3 and band from
        ' ref 2.
        param = New pyWizBitfieldParam(Me, _apiRef.refs(_index).demod.enable, wizObj, "EnableOutput")
        _output_params.Add(param.Method, param)
        enableParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.refs(bandRefIndex).demod.demod_bandsel, wizObj, "Band")
        _output_params.Add(param.Method, param)
        bandParam = param

        MyBase.InitOutputParams()
    End Sub

    Protected Overrides Sub InitInputParams()

        Dim param As pyWizInputParam

        ' The default comes from the InputFrequency child, so the page input and the child start
        ' with the same value.
        param = New pyWizInputParam(wizObj, "Freq", InputFrequency._default, False)
        _input_params.Add(param.Method, param)
        input_freq = param

        param = New pyWizInputParam(wizObj, "Enable", "0")
        _input_params.Add(param.Method, param)
        input_enable = param

        MyBase.InitInputParams()
    End Sub

    Protected Overrides Sub InitDisplayParams()

        MyBase.InitDisplayParams()

    End Sub

    Public Sub SetManager(ByRef mgmt As DemodulatorManager)
        Manager = mgmt
    End Sub

    Public Overrides Sub LoadOutputParameters()
        ' Enable combines the base flag with the Enable input, so if either is off, the enable
        ' bitfield is loaded explicitly before the base load.
        If Not Enable Then
            enableParam.Load()
        End If
        MyBase.LoadOutputParameters()
        ' The manager gets the frequency only after an error-free load while enabled. SetManager
        ' must have been called before this point, or Manager is Nothing.
        If Not LocalError And Enable Then
            Manager.UserFreq = input_freq.BufferedValue
        End If
    End Sub

    Public Property Index As UInt16
        Set(value As UInt16)
            _index = value
        End Set
        Get
            Return _index
        End Get
    End Property

    ''' <summary>
    ''' Runs when InputFrequency raises Sync. The child's value is copied into the Freq input and
    ''' passed to UpdateWizInputParam.
    ''' </summary>
    Protected Sub SyncFrequency(ByVal valueRef As String) Handles InputFrequency.Sync
        input_freq.Value = valueRef
        UpdateWizInputParam(input_freq)
    End Sub

    Public Overrides Property Enable As Boolean
        Get
            Dim baseEn = MyBase.Enable
            Try
                ' If the buffered Enable value is not a key of _int2boolDict, the lookup throws
                ' and the base flag alone decides.
                baseEn = baseEn And _int2boolDict(input_enable.BufferedValue)
            Catch ex As KeyNotFoundException
            End Try
            Return baseEn
        End Get
        Set(value As Boolean)
            ' The setter only writes the Enable input, converted through _bool2intDict.
            ' MyBase.Enable is left unchanged, so the getter can still return False.
            input_enable.Value = _bool2intDict(value)
            UpdateWizInputParam(input_enable)
        End Set
    End Property

    Public ReadOnly Property EnableOutput As String
        Get
            ' Both outputs are returned through OutputReturn, using the bitfield captured in
            ' InitOutputParams.
            Return OutputReturn(enableParam)
        End Get
    End Property

    Public ReadOnly Property Band As String
        Get
            Return OutputReturn(bandParam)
        End Get
    End Property

End Class
