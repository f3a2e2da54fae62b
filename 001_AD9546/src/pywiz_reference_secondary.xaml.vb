' Code-behind for a secondary reference's wizard page. It follows the same pattern as
' pywiz_reference, but has only a single-ended format field and no receiver or differential mode.
' Input divider, period, power-down and single-ended format bitfields of _apiRef.refs(_index) are
' bound as output params, so Index must be set before InitOutputParams runs. Frequency, set point,
' enable and a force-disable flag go to the wizard as input params. Turning the reference on
' raises the Enabled event, and the ForceDisable setter copies the base flag into the wizard.
Imports AD9546.Components
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class pywiz_reference_secondary
    Inherits base_pywiz

    ''' <summary>
    ''' Index into _apiRef.refs and into the chip manager's reference list; defaults to the first
    ''' entry.
    ''' </summary>
    Private _index As UShort = 0

    ' Output parameter
    Private indivParam As pyWizBitfieldParam
    Private periodParam As pyWizBitfieldParam
    Private pdParam As pyWizBitfieldParam
    Private output_format As pyWizBitfieldParam

    ' Input parameters
    Private ftdcDisplay As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")
    ''' <summary>
    ''' InitInputParams and InitDisplayParams reassign these fields to the instances they register,
    ''' and the properties use whichever instance the field then holds.
    ''' </summary>
    Private input_freq As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")
    Private input_setPoint As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")
    Private input_enable As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")
    Private input_disable As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")

    Public Sub New()
        MyBase.New()
        InitializeComponent()


        _children.Add(InputFrequency.Name, InputFrequency)
        _children.Add(SetPointFrequency.Name, SetPointFrequency)
        ' The Demodulator is a registered child only with external tagging; otherwise it stays
        ' hidden.
        If AD9546.Globals.HasExtTagging Then
            _children.Add(Demodulator.Name, Demodulator)
        Else
            Demodulator.Visibility = Visibility.Collapsed
        End If
    End Sub

    Protected Overrides Sub InitOutputParams()
        Dim mParam As pyWizBitfieldParam
        mParam = New pyWizBitfieldParam(Me, _apiRef.refs(_index).period.r, wizObj, "InputDivide")
        _output_params.Add(mParam.Method, mParam)
        indivParam = mParam

        mParam = New pyWizBitfieldParam(Me, _apiRef.refs(_index).period.period, wizObj, "Period")
        _output_params.Add(mParam.Method, mParam)
        periodParam = mParam

        mParam = New pyWizBitfieldParam(Me, _apiRef.refs(_index).receiver.ref_tdc_a_pd, wizObj, "PowerDown")
        _output_params.Add(mParam.Method, mParam)
        pdParam = mParam

        ' AutoLoad is left as constructed here, so LoadOutputParameters has no mode-dependent
        ' branch for this field.
        mParam = New pyWizBitfieldParam(Me, _apiRef.refs(_index).receiver.single_ended_mode_div1, "", "SingleEndedMode")
        _output_params.Add(mParam.Method, mParam)
        output_format = mParam

        MyBase.InitOutputParams()
    End Sub

    Protected Overrides Sub InitInputParams()
        Dim mParam As pyWizInputParam
        mParam = New pyWizInputParam(wizObj, "Freq", InputFrequency._default, False)
        _input_params.Add(mParam.Method, mParam)
        input_freq = mParam

        mParam = New pyWizInputParam(wizObj, "SetPoint", SetPointFrequency._default, False)
        _input_params.Add(mParam.Method, mParam)
        input_setPoint = mParam

        mParam = New pyWizInputParam(wizObj, "Enable", "0")
        _input_params.Add(mParam.Method, mParam)
        input_enable = mParam

        ' Holds the value written by the ForceDisable property setter.
        mParam = New pyWizInputParam(wizObj, "ForceDisable", "0")
        _input_params.Add(mParam.Method, mParam)
        input_disable = mParam

        ' Unlike pywiz_reference, the manager is set whether or not HasExtTagging is true; the
        ' constructor still hides the control when tagging is absent.
        Demodulator.SetManager(_chipManager.InputSources.Refs(Index).Demod)

        MyBase.InitInputParams()
    End Sub

    Protected Overrides Sub InitDisplayParams()
        Dim mParam As pyWizInputParam
        mParam = New pyWizInputParam(wizObj, "Ftdc", "0")
        mParam.IsSilent = True
        _display_params.Add(mParam.Method, mParam)
        ftdcDisplay = mParam

        MyBase.InitDisplayParams()
    End Sub

    Public Overrides Sub SyncInputParameters()
        MyBase.SyncInputParameters()
        ' Re-runs the setter with the current value so the wizard, the demodulator, the Enabled
        ' event and TopRef all reflect the synced state.
        Enable = Enable
    End Sub

    Public Overrides Sub LoadOutputParameters()
        ' Only a disabled reference needs its power-down bit loaded explicitly before the base
        ' load.
        If Enable = False Then
            pdParam.Load()
        End If

        MyBase.LoadOutputParameters()
        ' Frequency is forwarded only after a load with no local error on an enabled reference.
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
            ' The demodulator follows the index; register fields bound in InitOutputParams are not
            ' rebound here.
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
    ''' Raised from the Enable setter each time the resulting state is true, including the re-apply
    ''' done by SyncInputParameters.
    ''' </summary>
    Public Event Enabled()

    Public Overrides Property Enable() As Boolean
        Get
            Dim val As Boolean = MyBase.Enable
            Try
                ' True only when the base enable and the buffered Enable input are both true; a
                ' value missing from _int2boolDict counts as disabled.
                val = val And _int2boolDict(input_enable.BufferedValue)
            Catch ex As Collections.Generic.KeyNotFoundException
                val = False
            End Try
            Return val
        End Get
        Set(ByVal value As Boolean)
            input_enable.Value = _bool2intDict(value)
            UpdateWizInputParam(input_enable)
            ' Re-read through the getter, which also folds in the base enable, so the event and
            ' the demodulator follow the stored flag rather than the requested one.
            value = Enable

            ' Fires even if the reference was already enabled, so subscribers see every set that
            ' ends enabled.
            If value Then
                RaiseEvent Enabled()
            End If

            Demodulator.ForceDisable = Not value

            TopRef.NotifyPropertyChanged(Me.Name & "Enable")
        End Set

    End Property

    Public Overrides Property ForceDisable() As Boolean
        Get
            Return MyBase.ForceDisable
        End Get
        Set(ByVal value As Boolean)
            ' The base flag and the wizard input are written together; the getter returns only the
            ' base value.
            MyBase.ForceDisable = value
            input_disable.Value = _bool2intDict(value)
            UpdateWizInputParam(input_disable)
        End Set
    End Property

    Public Property SingleEndedMode() As UShort
        Get
            ' Throws if the read-back string is not a whole number within UShort range.
            Return Convert.ToUInt16(OutputReturn(output_format))
        End Get
        Set(value As UShort)
            output_format.BufferedValue = value.ToString()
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
            ' Once initialised, a power-down bit of 0 on a disabled reference turns Enable on,
            ' which also raises Enabled and lifts the demodulator's force-disable.
            If _initialized And Enable = False And val = "0" Then Enable = True
            Return val
        End Get
    End Property

    Public ReadOnly Property Ftdc() As String
        Get
            Return ftdcDisplay.BufferedValue
        End Get
    End Property
End Class
