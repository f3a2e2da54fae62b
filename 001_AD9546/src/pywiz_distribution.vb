' Serves as the base page for one output distribution channel, chosen by Channel, and pywiz_dist0
' and pywiz_dist1 derive from it. It binds the channel's APLL feedback divider, DPLL tuning word
' and power-down register as output parameters. It registers Enable, Fnco and Fvco as display
' parameters and exposes Fnco and Fvco as read-only strings. Channel must be set before
' InitOutputParams runs, because the bitfields bind to channel(_ch) at that point.
Imports System.Windows.Controls
Public Class pywiz_distribution
    Inherits base_pywiz

    Private _ch As UInt16 = 0

    Private aplldivParam As pyWizBitfieldParam
    Private ftwParam As pyWizBitfieldParam
    Private pdParam As pyWizBitfieldParam

    ''' <summary>
    ''' These are placeholders, so the fields are not Nothing before InitDisplayParams replaces them
    ''' with the registered parameters.
    ''' </summary>
    Private fncoDisplay As New pyWizInputParam(wizObj, "Temp", "0")
    Private fvcoDisplay As New pyWizInputParam(wizObj, "Temp", "0")

    Private input_enable As New pyWizInputParam(wizObj, "Temp", "0")

    Protected Overrides Sub InitOutputParams()

        Dim param As pyWizBitfieldParam


        param = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).apll.fbdiv_ratio, wizObj, "ApllDivide")
        _output_params.Add(param.Method, param)
        aplldivParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).dpll.ftw, wizObj, "NcoTuningWord")
        _output_params.Add(param.Method, param)
        ftwParam = param

        param = New pyWizBitfieldParam(Me, _apiRef.channel(_ch).pd_reg, wizObj, "PowerDown")
        _output_params.Add(param.Method, param)
        pdParam = param
    End Sub

    Protected Overrides Sub InitDisplayParams()

        Dim param As pyWizInputParam

        ' Enable is a display parameter here, not an input parameter, yet the Enable property
        ' reads and writes it the same way.
        param = New pyWizInputParam(wizObj, "Enable", "0")
        _display_params.Add(param.Method, param)
        input_enable = param

        param = New pyWizInputParam(wizObj, "Fnco", "0")
        param.IsSilent = True
        _display_params.Add(param.Method, param)
        fncoDisplay = param

        param = New pyWizInputParam(wizObj, "Fvco", "0")
        param.IsSilent = True
        _display_params.Add(param.Method, param)
        fvcoDisplay = param

        MyBase.InitDisplayParams()

    End Sub

    Public Overrides Sub LoadOutputParameters()
        ' If either the base flag or the Enable display value is off, pdParam is loaded on its own
        ' before the base loads the outputs.
        If Not Enable Then
            pdParam.Load()
        End If
        MyBase.LoadOutputParameters()
    End Sub

    Public Property Channel As UInt16
        Set(value As UInt16)
            _ch = value
        End Set
        Get
            Return _ch
        End Get
    End Property

    Public Overrides Property Enable As Boolean
        Get
            Dim baseEn = MyBase.Enable
            Try
                ' A buffered value missing from _int2boolDict throws KeyNotFoundException, which
                ' is caught, so only the base flag counts.
                baseEn = baseEn And _int2boolDict(input_enable.BufferedValue)
            Catch ex As KeyNotFoundException
            End Try
            Return baseEn
        End Get
        Set(value As Boolean)
            ' Writing updates only the Enable display value, through _bool2intDict and
            ' UpdateWizInputParam, and leaves MyBase.Enable as it was.
            input_enable.Value = _bool2intDict(value)
            UpdateWizInputParam(input_enable)
        End Set
    End Property

    Public ReadOnly Property Fnco As String
        Get
            ' This returns the buffered text as stored, with no conversion; Fvco below works the
            ' same way.
            Return fncoDisplay.BufferedValue
        End Get
    End Property

    Public ReadOnly Property Fvco As String
        Get
            Return fvcoDisplay.BufferedValue
        End Get
    End Property

End Class
