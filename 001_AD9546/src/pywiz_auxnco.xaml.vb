' Drives one auxiliary NCO, chosen by Index, from a user frequency, an enable flag and a
' pulse-width equation. It exposes the resulting center frequency, offset and pulse-width exponent
' and significand bitfields. The InputFrequency child feeds Freq through its Sync event. The
' Embedded_Clock child receives this NCO's tag manager in InitInputParams, and the Index setter
' keeps it on the same index. Enable couples the two panels: its setter turns the tag panel's
' ForceDisable on whenever this NCO is effectively disabled, and it notifies TopRef so bindings on
' Name & "Enable" re-evaluate.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class pywiz_auxnco : Inherits base_pywiz

    Private _index As UInt16 = 0

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _children.Add(Me.InputFrequency.Name, Me.InputFrequency)
        ' Embedded_Clock joins the child dictionary only when HasExtTagging is true. Its Index,
        ' manager and ForceDisable are still set either way.
        If HasExtTagging = True Then
            _children.Add(Me.Embedded_Clock.Name, Me.Embedded_Clock)
        End If

    End Sub

    Private fcenterParam As pyWizBitfieldParam
    Private foffsetParam As pyWizBitfieldParam
    Private pwExpParam As pyWizBitfieldParam
    Private pwSigParam As pyWizBitfieldParam

    Protected Overrides Sub InitOutputParams()
        Dim param As pyWizBitfieldParam

        param = New pyWizBitfieldParam(Me, _apiRef.aux_nco(_index).freq_center, wizObj, "FrequencyCenter")
        _output_params.Add(param.Method, param)
        fcenterParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.aux_nco(_index).freq_offset, wizObj, "FrequencyOffset")
        _output_params.Add(param.Method, param)
        foffsetParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.aux_nco(_index).pulse_width_exponent, wizObj, "PulseWidthExp")
        _output_params.Add(param.Method, param)
        pwExpParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.aux_nco(_index).pulse_width_significand, wizObj, "PulseWidthSignificand")
        _output_params.Add(param.Method, param)
        pwSigParam = param

        MyBase.InitOutputParams()
    End Sub

    Private input_freq As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_enable As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_pulse As New pyWizInputParam(wizObj, "Temp", "0")

    Protected Overrides Sub InitInputParams()
        Dim param As pyWizInputParam

        param = New pyWizInputParam(wizObj, "Freq", InputFrequency._default, False)
        _input_params.Add(param.Method, param)
        input_freq = param

        param = New pyWizInputParam(wizObj, "Enable", "0")
        _input_params.Add(param.Method, param)
        input_enable = param

        ' PulseWidth is flagged as an equation input that overwrites its input. It is committed
        ' from the pw text box on Enter rather than from a child panel.
        param = New pyWizInputParam(wizObj, "PulseWidth", "0")
        param.OverWritesInput = True
        param.IsEquationInput = True
        _input_params.Add(param.Method, param)
        input_pulse = param

        ' Looks up the tag manager by Index, so Index must already hold this NCO's number when
        ' InitInputParams runs.
        Embedded_Clock.SetManager(_chipManager.InputSources.AuxNcos.Item(CInt(Me.Index)).Tag)

        MyBase.InitInputParams()
    End Sub

    Public Overrides Sub SyncInputParameters()
        MyBase.SyncInputParameters()
        ' The self-assignment reruns the Enable setter, so ForceDisable and the TopRef
        ' notification follow the values just synced.
        Enable = Enable
    End Sub

    Public Overrides Sub LoadOutputParameters()
        MyBase.LoadOutputParameters()
        ' The buffered frequency reaches the chip manager's AuxNcos entry only after a load with
        ' no local error while the NCO is enabled.
        If LocalError = False And Enable = True Then
            _chipManager.InputSources.AuxNcos.Item(CInt(Me.Index)).UserFreq = input_freq.BufferedValue
        End If
    End Sub
    
    Public Property Index() As UInt16
        Get
            Return _index
        End Get
        Set(ByVal value As UInt16)
            _index = value
            ' Keeps the tag panel on the same NCO as this panel.
            Embedded_Clock.Index = value
        End Set
    End Property

    Protected Sub SyncFrequency(valueRef As String) Handles InputFrequency.Sync
        input_freq.Value = valueRef
        UpdateWizInputParam(input_freq)
    End Sub

    ''' <summary>
    ''' Only Enter commits the text box; other keystrokes leave PulseWidth unchanged.
    ''' </summary>
    Private Sub PulseWidth_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            PulseWidth = pw.Text
        End If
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

            ' Re-reads the effective value, which also depends on MyBase.Enable and on the
            ' buffered value mapping. For example, setting True while the base reports False still
            ' leaves the tag panel force-disabled.
            value = Enable
            Embedded_Clock.ForceDisable = Not (value)
            ' For the AuxNCO0 child of pywiz_auxncos this raises AuxNCO0Enable. Source combo items
            ' whose binding path matches that name then re-evaluate IsEnabled.
            TopRef.NotifyPropertyChanged(Me.Name & "Enable")
        End Set
    End Property
    Public Property PulseWidth As String
        Get
            Return input_pulse.BufferedValue
        End Get
        Set(value As String)
            input_pulse.Value = value
            UpdateWizInputParam(input_pulse)
        End Set
    End Property

    Public ReadOnly Property FrequencyCenter As String
        Get
            Return OutputReturn(fcenterParam)
        End Get
    End Property

    Public ReadOnly Property FrequencyOffset As String
        Get
            Return OutputReturn(foffsetParam)
        End Get
    End Property

    Public ReadOnly Property PulseWidthExp As String
        Get
            Return OutputReturn(pwExpParam)
        End Get
    End Property

    Public ReadOnly Property PulseWidthSignificand As String
        Get
            Return OutputReturn(pwSigParam)
        End Get
    End Property


End Class
