' Wizard page for the auxiliary DPLL that exposes a bandwidth input and an enable flag as wizard
' input parameters, and reads the closed-loop bandwidth back as an output. The constructor picks
' which child controls to register by legacy mode. Edits to the bandwidth control raise Sync,
' which writes the value and pushes it through UpdateWizInputParam, the same path the Bandwidth
' setter uses. BandwidthOutput reads the output through OutputReturn.
Imports System.Collections.ObjectModel

Public Class pywiz_auxdpll
    Inherits base_pywiz

    'Parameters
    Private lbwParam As pyWizBitfieldParam
    Private sourceParam As pyWizBitfieldParam

    Private numeratorParam As pyWizBitfieldParam
    Private denominatorParam As pyWizBitfieldParam
    'Input Parameters
    Private input_lbw As New pyWizInputParam(wizObj, "Temp", "0")
    Private input_enable As New pyWizInputParam(wizObj, "Temp", "0")

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.IsLegacy = AD9546.Globals.IsAuxDpllLegacy()
        NotifyPropertyChanged("IsLegacy")

        ' Legacy mode registers the single Source control. Otherwise it registers Primary and
        ' Secondary. The unused controls are collapsed either way.
        If Me.IsLegacy = True Then
            _children.Add(Me.Source.Name, Me.Source)
            Me.Primary.Visibility = Windows.Visibility.Collapsed
            Me.Secondary.Visibility = Windows.Visibility.Collapsed
        Else
            _children.Add(Me.Primary.Name, Me.Primary)
            _children.Add(Me.Secondary.Name, Me.Secondary)
            Me.Source.Visibility = Windows.Visibility.Collapsed
        End If

        ' Bandwidth is registered in both modes.
        _children.Add(Me.InputBandwidth.Name, Me.InputBandwidth)
    End Sub

    Protected Overrides Sub InitOutputParams()
        Dim temp As pyWizBitfieldParam

        temp = New pyWizBitfieldParam(Me, _apiRef.Dclk.Domain.Dpll.closed_bandwidth, wizObj, "BandwidthOutput")
        ' Output parameters are keyed by Method, and lbwParam keeps a direct reference for
        ' BandwidthOutput.
        _output_params.Add(temp.Method, temp)
        lbwParam = temp

        MyBase.InitOutputParams()
    End Sub

    Protected Overrides Sub InitInputParams()
        Dim temp As pyWizInputParam
        ' The starting value comes from the bandwidth control's own default.
        temp = New pyWizInputParam(wizObj, "Bandwidth", Me.InputBandwidth._default, False)
        _input_params.Add(temp.Method, temp)
        input_lbw = temp

        temp = New pyWizInputParam(wizObj, "Enable", "0")
        _input_params.Add(temp.Method, temp)
        input_enable = temp

        MyBase.InitInputParams()
    End Sub

    Protected Overrides Sub InitDisplayParams()

        MyBase.InitDisplayParams()
    End Sub

    Protected Overrides Sub InitCollections()
        MyBase.InitCollections()
    End Sub

    Public Overrides Sub LoadOutputParameters()
        MyBase.LoadOutputParameters()
    End Sub

    'Properties
    Protected Sub SyncBandwidth(ByVal valueRef As String) Handles InputBandwidth.Sync
        input_lbw.Value = valueRef
        UpdateWizInputParam(input_lbw)
    End Sub

    Public Overrides Property Enable As Boolean
        Get
            Dim r As Boolean = MyBase.Enable
            Try
                ' Enable is true only when the base Enable is true and the buffered value maps to
                ' true. A buffered value missing from _int2boolDict reads as False.
                r = r And _int2boolDict(input_enable.BufferedValue)
            Catch ex As KeyNotFoundException
                r = False
            End Try
            Return r
        End Get
        Set(value As Boolean)
            ' The setter writes only the wizard input, not the base Enable.
            input_enable.Value = _bool2intDict(value)
            UpdateWizInputParam(input_enable)
        End Set
    End Property


    Public Property Bandwidth As String
        Get
            ' Returns the buffered value, not the last assigned Value.
            Return input_lbw.BufferedValue
        End Get
        Set(ByVal value As String)
            input_lbw.Value = value
            UpdateWizInputParam(input_lbw)
        End Set
    End Property

    Public ReadOnly Property BandwidthOutput As String
        Get
            Return OutputReturn(lbwParam)
        End Get
    End Property

    ''' <summary>
    ''' The False default is overwritten in the constructor before children are registered.
    ''' </summary>
    Public Property IsLegacy As Boolean = False

End Class
