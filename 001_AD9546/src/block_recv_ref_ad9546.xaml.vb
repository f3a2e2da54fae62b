''' <summary>
''' Shows a reference receiver block whose tooltip names the paired reference and adds the frequency
''' range only when IsSecondary is set. Setting IsSecondary rebuilds the tooltip but setting RefName
''' does not, so the name should be set first. Power is not tied to any bitfield: writing power does
''' nothing and reading it always gives True. RefName returns the stored name, repeated when
''' IsSecondary is set, so "A" reads back as "AA". The Ctrl + Click hint appears only when
''' Globals.HasExtTagging is true.
''' </summary>
Public Class block_recv_ref_ad9546
    Private _secondary As Boolean = False
    Private _mode As Boolean = False
    Private _seEnMode As UShort = 0
    Private _sePdVal = 3
    Private _name As String = "A"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        RenderView(MainCanvas)
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Protected Overrides Sub Update_tooltip()
        Dim _message As String = "Click to toggle receiver enable." & vbCr
        If Globals.HasExtTagging Then
            _message += "Ctrl + Click to toggle demodulator enable." & vbCr
        End If
        _message += "Shares a common receiver with Ref" & _name
        If IsSecondary Then
            _message = _message + "." + vbCr + "Freq range: " + Validator.displaystringunits(_fmin, 0) + " - " + Validator.displaystringunits(_fmaxLimit, 0)
        Else
            _message += _name & "."
        End If

        ToolTip = _message
    End Sub

    Protected Overrides Sub power_to_bitfield(bool As Boolean, Optional _i As Integer = 0)
    End Sub

    Protected Overrides Function bitfield_to_power(Optional _i As Integer = 0)
        Return True
    End Function

    Public Property IsSecondary As Boolean
        Get
            Return _secondary
        End Get
        Set(value As Boolean)
            _secondary = value
            Update_tooltip()
        End Set
    End Property

    Public Property RefName As String
        Get
            Dim _out As String = Me._name
            If IsSecondary Then
                _out += _name
            End If
            Return _out
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property
End Class
