' Wizard page for one Iuts entry, chosen by Index, with a child frequency control.
' InitOutputParams binds an "EnableOutput" bitfield to the entry's valid field. InitInputParams
' registers "Freq" and "Enable" inputs, replacing the "Temp" placeholders held in the fields.
' Frequency edits reach input_freq through the child's Sync event. The Enable property combines
' the base flag with the buffered input. LoadOutputParameters copies the buffered frequency into
' the chip manager's matching Iuts entry when there is no local error and the page is enabled.
Imports System.Windows

Partial Public Class pywiz_iuts
    Inherits base_pywiz

    Public Sub New()
        InitializeComponent()
        _children.Add(InputFrequency.Name, InputFrequency)
    End Sub
    Dim enableParam As pyWizBitfieldParam
    Protected Overrides Sub InitOutputParams()
        ' Uses whatever _index holds at this point, 0 by default, so Index must be set before
        ' output params are initialised.
        Dim param As pyWizBitfieldParam = _
            New pyWizBitfieldParam(Me, _
                                    _apiRef.Dclk.Iuts(_index).valid, _
                                    wizObj, _
                                    "EnableOutput")
        _output_params.Add(param.Method, param)
        enableParam = param
        MyBase.InitOutputParams()
    End Sub

    ''' <summary>
    ''' Placeholders keep these fields non-Nothing until InitInputParams swaps in the registered
    ''' params.
    ''' </summary>
    Dim input_freq As New pyWizInputParam(wizObj, "Temp", "0")
    Dim input_enable As New pyWizInputParam(wizObj, "Temp", "0")
    Protected Overrides Sub InitInputParams()
        'All controls should implement these.
        Dim param As _
            pyWizInputParam = New pyWizInputParam(wizObj, "Freq", InputFrequency._default, False)
        _input_params.Add(param.Method, param)
        input_freq = param
        param = New pyWizInputParam(wizObj, "Enable", "0")
        _input_params.Add(param.Method, param)
        input_enable = param
        MyBase.InitInputParams()
    End Sub

    Private _index As UInt16 = 0

    Public Overrides Sub SyncInputParameters()
        MyBase.SyncInputParameters()
        ' Reads the combined getter and writes it back, so the Enable input is rewritten and the
        ' change notification is raised. With base Enable False and buffered "1", the input
        ' becomes the mapping for False.
        Enable = Enable
    End Sub

    Public Overrides Sub LoadOutputParameters()
        MyBase.LoadOutputParameters()
        If Not LocalError And Enable Then
            ' CDbl fails on a buffered value that is not numeric.
            _chipManager.InputSources.Iuts(Index).UserFreq = CDbl(input_freq.BufferedValue)
        End If
    End Sub

    Public Property Index As UInt16
        Get
            Return _index
        End Get
        Set(value As UInt16)
            _index = value
        End Set
    End Property

    Protected Sub SyncFrequency(ByVal valueRef As String) Handles InputFrequency.Sync
        input_freq.Value = valueRef
        UpdateWizInputParam(input_freq)
    End Sub

    Public Overrides Property Enable As Boolean
        Get
            Dim val As Boolean = MyBase.Enable
            Try
                ' A buffered value missing from the dictionary forces the result to False.
                val = val And _int2boolDict(input_enable.BufferedValue)
            Catch e As KeyNotFoundException
                val = False
            End Try
            Return val
        End Get
        Set(value As Boolean)
            input_enable.Value = _bool2intDict(value)
            UpdateWizInputParam(input_enable)
            ' Raises the notification under the upper-cased control name plus "Enable".
            TopRef.NotifyPropertyChanged(Name.ToUpper() & "Enable")
        End Set
    End Property

    Public ReadOnly Property EnableOutput As String
        Get
            Return OutputReturn(enableParam)
        End Get
    End Property

End Class
