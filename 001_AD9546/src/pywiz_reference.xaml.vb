' Code-behind for one reference input's wizard page. It binds register bitfields of the reference
' selected by Index (input divider, period, TDC power-down, receiver mode and the two format
' fields) as output parameters, and sends the user's choices (frequency, set point, enable,
' receiver and differential mode) to the wizard object as input parameters. Index must be set
' before InitOutputParams runs, because the bitfields are bound to _apiRef.refs(_index) at that
' moment. Setters write both the buffered register value and the matching input parameter, then
' call UpdateWizInputParam. The enable state also drives the demodulator child and change notices
' on TopRef.
Imports AD9546.Components
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class pywiz_reference
    Inherits base_pywiz

    ''' <summary>
    ''' Selects which entry of _apiRef.refs and of the chip manager's reference list this page works
    ''' on; defaults to the first.
    ''' </summary>
    Private _index As UShort = 0

    ' Output parameter
    Private indivParam As pyWizBitfieldParam
    Private periodParam As pyWizBitfieldParam
    Private pdParam As pyWizBitfieldParam
    ' Receiver mode output parameter
    Private output_mode As pyWizBitfieldParam
    ' Differential mode output parameter
    Private output_diffFormat As pyWizBitfieldParam
    ' Single ended mode output parameter
    Private output_seFormat As pyWizBitfieldParam

    ' Input parameters
    Private ftdcDisplay As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")
    ''' <summary>
    ''' InitInputParams and InitDisplayParams reassign these fields to the instances they add to the
    ''' parameter collections, and the properties below work with whichever instance the field then
    ''' holds.
    ''' </summary>
    Private input_recvMode As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")
    Private input_diffMode As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")
    Private input_freq As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")
    Private input_setPoint As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")
    Private input_enable As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")

    Public Sub New()
        MyBase.New()
        InitializeComponent()


        ' Children are keyed by control name; the Demodulator is registered only when external
        ' tagging is present, and is otherwise hidden and kept out of _children.
        _children.Add(InputFrequency.Name, InputFrequency)
        _children.Add(SetPointFrequency.Name, SetPointFrequency)
        If AD9546.Globals.HasExtTagging Then
            _children.Add(Demodulator.Name, Demodulator)
        Else
            Demodulator.Visibility = Visibility.Collapsed
        End If
    End Sub

    Protected Overrides Sub InitOutputParams()
        Dim mParam As pyWizBitfieldParam
        ' Each param is bound to a register field of refs(_index) and kept in a field, so the
        ' properties below can read it without a lookup by Method name.
        mParam = New pyWizBitfieldParam(Me, _apiRef.refs(_index).period.r, wizObj, "InputDivide")
        _output_params.Add(mParam.Method, mParam)
        indivParam = mParam

        mParam = New pyWizBitfieldParam(Me, _apiRef.refs(_index).period.period, wizObj, "Period")
        _output_params.Add(mParam.Method, mParam)
        periodParam = mParam

        mParam = New pyWizBitfieldParam(Me, _apiRef.refs(_index).receiver.ref_tdc_a_pd, wizObj, "PowerDown")
        _output_params.Add(mParam.Method, mParam)
        pdParam = mParam

        mParam = New pyWizBitfieldParam(Me, _apiRef.refs(_index).receiver.mode, "", "ReceiverMode")
        _output_params.Add(mParam.Method, mParam)
        output_mode = mParam

        mParam = New pyWizBitfieldParam(Me, _apiRef.refs(_index).receiver.differential_mode, "", "DifferentialMode")
        _output_params.Add(mParam.Method, mParam)
        ' Differential and single-ended formats are not auto-loaded; LoadOutputParameters loads
        ' exactly one of them, chosen by the current receiver mode.
        mParam.AutoLoad = False
        output_diffFormat = mParam

        mParam = New pyWizBitfieldParam(Me, _apiRef.refs(_index).receiver.single_ended_mode_div1, "", "SingleEndedMode")
        _output_params.Add(mParam.Method, mParam)
        mParam.AutoLoad = False
        output_seFormat = mParam

        MyBase.InitOutputParams()
    End Sub

    Protected Overrides Sub InitInputParams()
        Dim mParam As pyWizInputParam
        ' Freq and SetPoint start from the defaults of their frequency controls; SyncFrequency and
        ' SyncSetPoint overwrite them whenever those controls raise Sync.
        mParam = New pyWizInputParam(wizObj, "Freq", InputFrequency._default, False)
        _input_params.Add(mParam.Method, mParam)
        input_freq = mParam

        mParam = New pyWizInputParam(wizObj, "SetPoint", SetPointFrequency._default, False)
        _input_params.Add(mParam.Method, mParam)
        input_setPoint = mParam

        mParam = New pyWizInputParam(wizObj, "Enable", "0")
        _input_params.Add(mParam.Method, mParam)
        input_enable = mParam

        mParam = New pyWizInputParam(wizObj, "ReceiverMode", "0")
        _input_params.Add(mParam.Method, mParam)
        input_recvMode = mParam

        mParam = New pyWizInputParam(wizObj, "DifferentialMode", "0")
        _input_params.Add(mParam.Method, mParam)
        input_diffMode = mParam

        If AD9546.Globals.HasExtTagging Then
            ' Uses Index, so the demodulator follows the same reference as the register fields;
            ' without external tagging no manager is set.
            Demodulator.SetManager(_chipManager.InputSources.Refs(Index).Demod)
        End If

        MyBase.InitInputParams()
    End Sub

    Protected Overrides Sub InitDisplayParams()
        Dim mParam As pyWizInputParam
        mParam = New pyWizInputParam(wizObj, "Ftdc", "0")
        ' Ftdc is silent and is only read back through the Ftdc property.
        mParam.IsSilent = True
        _display_params.Add(mParam.Method, mParam)
        ftdcDisplay = mParam

        MyBase.InitDisplayParams()
    End Sub

    Public Overrides Sub SyncInputParameters()
        MyBase.SyncInputParameters()
        ' Running the setter with the current value re-sends the enable flag to the wizard after
        ' the base sync, and re-applies it to the demodulator and TopRef.
        Enable = Enable
    End Sub

    Public Overrides Sub LoadOutputParameters()
        ' A disabled reference loads only its power-down bit. An enabled one loads the
        ' single-ended format when ReceiverMode is SE, and the differential format for any other
        ' mode.
        If Enable = False Then
            pdParam.Load()
        Else
            If ReceiverMode = RefPrimaryManager.ReceiverMode.SE Then
                output_seFormat.Load()
            Else
                output_diffFormat.Load()
            End If
        End If
        MyBase.LoadOutputParameters()
        ' The user frequency goes to the chip manager only when the load left no local error and
        ' the reference is enabled.
        If LocalError = False And Enable Then
            _chipManager.InputSources.Refs(Index).UserFreq = input_freq.BufferedValue
        End If
    End Sub

    Public Property Index() As UShort
        Get
            Return _index
        End Get
        Set(ByVal value As UShort)
            _index = value
            ' The demodulator follows the page index; this setter does not rebind the register
            ' fields already bound in InitOutputParams.
            Demodulator.Index = value
        End Set
    End Property

    Protected Sub SyncFrequency(ByVal valueRef As String) Handles InputFrequency.Sync
        input_freq.Value = valueRef
        UpdateWizInputParam(input_freq)
    End Sub

    Protected Sub SyncSetPoint(ByVal valueRef As String) Handles SetPointFrequency.Sync
        input_setPoint.Value = valueRef
        UpdateWizInputParam(input_setPoint)
    End Sub

    ''' <summary>
    ''' Receiver mode values: 0 leaves the differential receiver off (single-ended), which frees the
    ''' paired secondary reference.
    ''' </summary>
    Public Enum ModeEnum As UShort
        Receiver_Disable = 0
    End Enum

    Public Delegate Sub ModeChangedEventHandler(Mode As UShort)
    Public Event ModeChanged As ModeChangedEventHandler

    Public Overrides Property Enable() As Boolean
        Get
            ' True only when the base enable and the buffered Enable input are both true; a
            ' buffered value that is missing from _int2boolDict counts as disabled.
            Dim val As Boolean = MyBase.Enable
            Try
                val = val And _int2boolDict(input_enable.BufferedValue)
            Catch ex As Collections.Generic.KeyNotFoundException
                val = False
            End Try
            Return val
        End Get
        Set(ByVal value As Boolean)
            input_enable.Value = _bool2intDict(value)
            UpdateWizInputParam(input_enable)
            ' Re-reading the getter means the demodulator is force-disabled whenever the resulting
            ' state is off, even if true was requested while the base enable is false. The notice
            ' uses the page name followed by Enable as the property name.
            value = Enable
            Demodulator.ForceDisable = Not value
            TopRef.NotifyPropertyChanged(Me.Name & "Enable")
        End Set

    End Property

    Public Property ReceiverMode() As UShort
        Get
            ' Convert.ToUInt16 throws if the read-back string is not a whole number from 0 to
            ' 65535.
            Return Convert.ToUInt16(OutputReturn(output_mode))
        End Get
        Set(value As UShort)
            ' The mode is written both to the buffered register value and to the wizard input;
            ' DifferentialVisibility listeners and ModeChanged subscribers then see the new mode.
            output_mode.BufferedValue = value.ToString()
            input_recvMode.Value = value
            UpdateWizInputParam(input_recvMode)
            NotifyPropertyChanged("DifferentialVisibility")
            RaiseEvent ModeChanged(value)
        End Set
    End Property

    Public Property DifferentialMode() As UShort
        Get
            Return Convert.ToUInt16(OutputReturn(output_diffFormat))
        End Get
        Set(value As UShort)
            ' Same two-way write as ReceiverMode, but raises no notifications.
            output_diffFormat.BufferedValue = value.ToString()
            input_diffMode.Value = value
            UpdateWizInputParam(input_diffMode)
        End Set
    End Property

    Public Property SingleEndedMode() As UShort
        Get
            Return Convert.ToUInt16(OutputReturn(output_seFormat))
        End Get
        Set(value As UShort)
            ' Only the buffered register value changes; no wizard input parameter carries the
            ' single-ended format.
            output_seFormat.BufferedValue = value.ToString()
        End Set
    End Property

    Public ReadOnly Property InputDivide() As String
        Get
            Return OutputReturn(indivParam)
        End Get
    End Property

    Public ReadOnly Property Period() As String
        Get
            Return OutputReturn(periodParam)
        End Get
    End Property

    Public ReadOnly Property PowerDown() As String
        Get
            Dim val As String = OutputReturn(pdParam)
            ' Keeps the enable flag in line with the hardware: once initialised, a power-down bit
            ' of 0 on a disabled reference switches Enable on, which runs the setter and all its
            ' side effects.
            If _initialized And Enable = False And val = "0" Then Enable = True
            Return val
        End Get
    End Property

    Public ReadOnly Property Ftdc() As String
        Get
            Return ftdcDisplay.BufferedValue
        End Get
    End Property

    Public ReadOnly Property DifferentialVisibility() As Visibility
        Get
            ' Any mode other than Diff, Receiver_Disable included, collapses the differential
            ' controls.
            If ReceiverMode = RefPrimaryManager.ReceiverMode.Diff Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property
End Class
