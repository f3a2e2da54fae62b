' Wizard page for the system clock PLL. It holds three inputs (type, frequency, and a stability
' timer marked as an equation input), six sysclk bitfield outputs, and two silent display values,
' Fpfd and Fvco. Each Init override creates its parameters, registers them under their method
' names and keeps a field reference that the properties read through OutputReturn or
' BufferedValue. Setters, Enter in the stability box and the InputFrequency Sync handler send new
' values through UpdateWizInputParam. LoadOutputParameters runs the base load, then passes the
' input frequency to the chip manager's system clock only if the page is enabled and not in error.
Partial Public Class pywiz_sysclk_pll
    Inherits base_pywiz
    'Output Parameters
    Dim fbdivParam, mampParam, indivParam As pyWizBitfieldParam
    Dim doublerParam, reffreqParam As pyWizBitfieldParam
    Dim stableTimerParam As pyWizBitfieldParam
    'Display Parameters
    Dim fpfdDisplay As New pyWizInputParam(wizObj, "Temp", "0")

    Dim fvcoDisplay As New pyWizInputParam(wizObj, "Temp", "0")
    'Input Parameters
    Dim input_type As New pyWizInputParam(wizObj, "Temp", "0")
    Dim input_freq As New pyWizInputParam(wizObj, "Temp", "0")
    Dim input_stability As New pyWizInputParam(wizObj, "Temp", "0")

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _children.Add(InputFrequency.Name, Me.InputFrequency)
    End Sub

    'Determines the enable status of parameters and updates the tooltip
    Protected Overrides Sub Update_tooltip()
        MyBase.Update_tooltip()
    End Sub

    'Creates the output parameter objects
    Protected Overrides Sub InitOutputParams()
        Dim _tempParam As pyWizBitfieldParam

        _tempParam = New pyWizBitfieldParam(Me, _apiRef.sysclk.fb_div_ratio, wizObj, "FeedbackDivide")
        _output_params.Add(_tempParam.Method(), _tempParam)
        fbdivParam = _tempParam


        _tempParam = New pyWizBitfieldParam(Me, _apiRef.sysclk.mamp_enable, wizObj, "Mamp")
        _output_params.Add(_tempParam.Method(), _tempParam)
        mampParam = _tempParam


        _tempParam = New pyWizBitfieldParam(Me, _apiRef.sysclk.input_div_ratio, wizObj, "InputDivide")
        _output_params.Add(_tempParam.Method(), _tempParam)
        indivParam = _tempParam


        _tempParam = New pyWizBitfieldParam(Me, _apiRef.sysclk.doubler_enable, wizObj, "Doubler")
        _output_params.Add(_tempParam.Method(), _tempParam)
        doublerParam = _tempParam

        _tempParam = New pyWizBitfieldParam(Me, _apiRef.sysclk.ref_freq, wizObj, "RefFreq")
        _output_params.Add(_tempParam.Method(), _tempParam)
        reffreqParam = _tempParam

        _tempParam = New pyWizBitfieldParam(Me, _apiRef.sysclk.stability_timer, wizObj, "StabilityTimerOutput")
        _output_params.Add(_tempParam.Method(), _tempParam)
        stableTimerParam = _tempParam
    End Sub

    'Creates the input parameter objects
    Protected Overrides Sub InitInputParams()
        Dim _tmpParam As New pyWizInputParam(wizObj, "InputType", "0")
        _input_params.Add(_tmpParam.Method(), _tmpParam)
        input_type = _tmpParam

        _tmpParam = New pyWizInputParam(wizObj, "Freq", Me.InputFrequency._default, False)
        _input_params.Add(_tmpParam.Method(), _tmpParam)
        input_freq = _tmpParam

        _tmpParam = New pyWizInputParam(wizObj, "StabilityTimer", "50")
        _tmpParam.IsEquationInput = True
        _input_params.Add(_tmpParam.Method(), _tmpParam)
        input_stability = _tmpParam
    End Sub

    'Creates the display parameter objects
    Protected Overrides Sub InitDisplayParams()
        Dim _tmpParam As New pyWizInputParam(wizObj, "Fpfd", "0")
        _tmpParam.IsSilent = True
        _display_params.Add(_tmpParam.Method(), _tmpParam)
        fpfdDisplay = _tmpParam

        _tmpParam = New pyWizInputParam(wizObj, "Fvco", "0")
        _tmpParam.IsSilent = True
        _display_params.Add(_tmpParam.Method(), _tmpParam)
        fvcoDisplay = _tmpParam

        MyBase.InitDisplayParams()
    End Sub

    Protected Sub IsInError()
    End Sub

    'Loads the output parameter objects
    Public Overrides Sub LoadOutputParameters()
        MyBase.LoadOutputParameters()
        If Not Me.LocalError And Me.Enable Then
            Me._chipManager.SystemClock.UserFreq = CDbl(input_freq.BufferedValue)
        End If
    End Sub
    'Syncs the frequency between the main tab edit box and the pll freq edit box
    Protected Sub SyncFrequency(ByVal valueRef As String) Handles InputFrequency.Sync
        input_freq.Value = valueRef
        UpdateWizInputParam(input_freq)
    End Sub
    Private Sub Stability_KeyDown(sender As Object, e As Windows.Input.KeyEventArgs)
        If e.Key = Windows.Input.Key.Enter Then
            Me.StabilityTimer = Me.stability.Text
        End If
    End Sub
    Public Property InputType As UInt16
        Get
            Return Convert.ToUInt16(input_type.BufferedValue)
        End Get
        Set(value As UInt16)
            input_type.Value = value.ToString()
            UpdateWizInputParam(input_type)
        End Set
    End Property

    Public Property StabilityTimer As String
        Get
            Return input_stability.BufferedValue
        End Get
        Set(value As String)
            input_stability.BufferedValue = value
            input_stability.Value = value

            UpdateWizInputParam(input_stability)
        End Set
    End Property
    Public ReadOnly Property FeedbackDivide As String
        Get
            Return Me.OutputReturn(Me.fbdivParam)
        End Get
    End Property

    Public ReadOnly Property Mamp As String
        Get
            Return Me.OutputReturn(Me.mampParam)
        End Get
    End Property

    Public ReadOnly Property InputDivide As String
        Get
            Return Me.OutputReturn(Me.indivParam)
        End Get
    End Property

    Public ReadOnly Property Doubler As String
        Get
            Return Me.OutputReturn(Me.doublerParam)
        End Get
    End Property

    Public ReadOnly Property RefFreq As String
        Get
            Return Me.OutputReturn(Me.reffreqParam)
        End Get
    End Property

    Public ReadOnly Property Fpfd As String
        Get
            Return Me.fpfdDisplay.BufferedValue
        End Get
    End Property

    Public ReadOnly Property Fvco As String
        Get
            Return Me.fvcoDisplay.BufferedValue
        End Get
    End Property


End Class
