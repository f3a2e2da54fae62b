' Wizard page for one modulator (a, b or c, chosen by Index) on the channel chosen by Channel.
' InitOutputParams binds the enable and counter bitfields for that modulator. It also binds the
' shared modulation step, but only when extended tagging exists; otherwise it hides
' DeviationWrapper. InitInputParams registers "Freq", "Enable" and "DutyCycleDeviation".
' InitDisplayParams then exposes "DutyCycleDeviation", a new "TimeDeviation" value and, in legacy
' TDC mode, "Enable". Both Init methods read IsTdcLegacy, so it must hold its value before they
' run. The read-only output properties format the bound bitfields through OutputReturn.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls

Partial Public Class pywiz_modulator
    Inherits base_pywiz

    Public Sub New()
        InitializeComponent()
        IsTdcLegacy = Globals.IsTdcLegacy
        _children.Add(InputFrequency.Name, InputFrequency)
    End Sub

    Dim enableParam As pyWizBitfieldParam
    Dim countParam As pyWizBitfieldParam
    Dim stepParam As pyWizBitfieldParam
    Protected Overrides Sub InitOutputParams()
        Dim param As pyWizBitfieldParam
        Dim enableField As BitFieldContainer
        Dim counterField As BitFieldContainer
        ' Index 0 maps to the _a fields and 1 to _b; every other value, including out-of-range
        ' ones, maps to _c.
        If _index = 0 Then
            enableField = _apiRef.channel(_ch).distribution.mod_en_a
            counterField = _apiRef.channel(_ch).distribution.mod_counter_a
        ElseIf _index = 1 Then
            enableField = _apiRef.channel(_ch).distribution.mod_en_b
            counterField = _apiRef.channel(_ch).distribution.mod_counter_b
        Else
            enableField = _apiRef.channel(_ch).distribution.mod_en_c
            counterField = _apiRef.channel(_ch).distribution.mod_counter_c
        End If

        param = _
            New pyWizBitfieldParam(Me, _
                                    enableField, _
                                    wizObj, _
                                    "EnableOutput")
        _output_params.Add(param.Method, param)
        enableParam = param

        param = _
            New pyWizBitfieldParam(Me, _
                                    counterField, _
                                    wizObj, _
                                    "Counter")
        _output_params.Add(param.Method, param)
        countParam = param

        ' Without extended tagging, stepParam stays Nothing and no "ModulationStep" output is
        ' registered.
        If Globals.HasExtTagging Then
            param = _
                New pyWizBitfieldParam(Me, _
                                        _apiRef.channel(_ch).distribution.mod_step, _
                                        wizObj, _
                                        "ModulationStep")
            _output_params.Add(param.Method, param)
            stepParam = param
        Else
            DeviationWrapper.Visibility = Visibility.Collapsed
        End If
        MyBase.InitOutputParams()
    End Sub

    ''' <summary>
    ''' Placeholders until the Init methods replace them with the registered params.
    ''' </summary>
    Dim input_freq As New pyWizInputParam(wizObj, "Temp", "0")
    Dim input_enable As New pyWizInputParam(wizObj, "Temp", "0")
    Dim input_dcddev As New pyWizInputParam(wizObj, "Temp", "0")
    Dim input_timedev As New pyWizInputParam(wizObj, "Temp", "0")
    Protected Overrides Sub InitInputParams()
        'All controls should implement these.
        Dim param As _
            pyWizInputParam = New pyWizInputParam(wizObj, "Freq", InputFrequency._default, False)
        _input_params.Add(param.Method, param)
        input_freq = param
        param = New pyWizInputParam(wizObj, "Enable", "0")
        ' OverWritesInput is set on the Enable input only in legacy TDC mode.
        If IsTdcLegacy Then
            param.OverWritesInput = True
        End If
        _input_params.Add(param.Method, param)
        input_enable = param
        param = New pyWizInputParam(wizObj, "DutyCycleDeviation", "0")
        _input_params.Add(param.Method, param)
        input_dcddev = param
        MyBase.InitInputParams()
    End Sub

    Protected Overrides Sub InitDisplayParams()
        ' Looks up params that InitInputParams registered, so it must run after InitInputParams.
        Dim param As _
            pyWizInputParam = _input_params("DutyCycleDeviation")
        _display_params.Add(param.Method, param)
        If IsTdcLegacy() Then
            param = _input_params("Enable")
            _display_params.Add(param.Method, param)
        End If
        ' TimeDeviation exists only as a display param, never as an input.
        param = New pyWizInputParam(wizObj, "TimeDeviation", "0")
        _display_params.Add(param.Method, param)
        input_timedev = param
        MyBase.InitDisplayParams()
    End Sub

    Public Overrides Sub LoadOutputParameters()
        ' When disabled, the enable bitfield is loaded on its own before the base load.
        If Not Enable Then
            enableParam.Load()
        End If
        MyBase.LoadOutputParameters()
    End Sub

    Public Property IsTdcLegacy As Boolean = False

    Private _index As UInt16 = 0
    Private _ch As UInt16 = 0

    Public Property Index As UInt16
        Get
            Return _index
        End Get
        Set(value As UInt16)
            _index = value
        End Set
    End Property

    Public Property Channel As UInt16
        Get
            Return _ch
        End Get
        Set(value As UInt16)
            _ch = value
        End Set
    End Property

    Protected Sub SyncFrequency(ByVal valueRef As String) Handles InputFrequency.Sync
        input_freq.Value = valueRef
        UpdateWizInputParam(input_freq)
    End Sub

    Private Sub DcdDev_KeyDown(sender As Object, e As KeyEventArgs)
        ' Only Enter commits the text box; other keys leave DutyCycleDeviation untouched.
        If e.Key = Key.Enter Then
            DutyCycleDeviation = dcd_dev.Text
        End If
    End Sub

    Public Overrides Property Enable As Boolean
        Get
            Dim val As Boolean = MyBase.Enable
            Try
                ' Unlike the Iuts page, an unknown buffered value keeps the base flag. With base
                ' True and an unmapped value, Enable stays True.
                val = val And _int2boolDict(input_enable.BufferedValue)
            Catch e As KeyNotFoundException
            End Try
            Return val
        End Get
        Set(value As Boolean)
            ' Raises no property-change notification, unlike the Iuts page's Enable setter.
            input_enable.Value = _bool2intDict(value)
            UpdateWizInputParam(input_enable)
        End Set
    End Property

    Public Property DutyCycleDeviation As String
        Get
            Return input_dcddev.BufferedValue
        End Get
        Set(value As String)
            input_dcddev.Value = value
            UpdateWizInputParam(input_dcddev)
        End Set
    End Property

    Public ReadOnly Property TimeDeviation As String
        Get
            ' Reflects the buffered display value.
            Return input_timedev.BufferedValue
        End Get
    End Property

    Public ReadOnly Property EnableOutput As String
        Get
            Return OutputReturn(enableParam)
        End Get
    End Property

    Public ReadOnly Property Counter As String
        Get
            Return OutputReturn(countParam)
        End Get
    End Property

    Public ReadOnly Property ModulationStep As String
        Get
            Return OutputReturn(stepParam)
        End Get
    End Property

    End Class
