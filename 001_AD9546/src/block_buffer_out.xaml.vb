Option Explicit On
Option Infer On

Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports DortaTor.Devices.RegisterControls
Imports DortaTor.Devices.MemoryMap

Public Class block_buffer_out
    Inherits baseBuffer

    Protected _pdActiveLogic1 As Boolean = True
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)
    End Sub
    Protected Overrides Sub Update_tooltip()
        block.ToolTip = ("Click to toggle receiver power state." + vbCr + "Freq range: " + displaystringunits(_fmin, 0) + " - " + displaystringunits(_fmaxLimit, 0))
        chan_no.ToolTip = ("Click to toggle receiver power state." + vbCr + "Freq range: " + displaystringunits(_fmin, 0) + " - " + displaystringunits(_fmaxLimit, 0))

    End Sub
    ''' <summary>
    ''' Index 0 combines power bit fields 0 and 1; -1 reads bit field 0 alone; any other index reads
    ''' that bit field alone. With _pdActiveLogic (_pdActiveLogic1 for index 1) set, a set bit means powered down.
    ''' </summary>
    Protected Overrides Function bitfield_to_power(Optional ByVal _i As Integer = 0) As Object
        If _i = 0 Then
            Dim d As Boolean = CBool(GetBitfieldValueBuffer(_powerbf(0)))
            Dim e As Boolean = CBool(GetBitfieldValueBuffer(_powerbf(1)))
            ' Example: d = 1, e = 0 reports off when _pdActiveLogic is set, and on when it is
            ' clear.
            If _pdActiveLogic Then
                Return Not d And Not e
            Else
                Return d Or e
            End If
        Else
            Dim b As Boolean
            If _i = -1 Then
                b = CBool(GetBitfieldValueBuffer(_powerbf(0)))
            Else
                b = CBool(GetBitfieldValueBuffer(_powerbf(_i)))
            End If

            If If(_i > 0, _pdActiveLogic1, _pdActiveLogic) Then
                Return Not b
            Else
                Return b
            End If
        End If
    End Function
    Protected Overrides Sub _togglepower()
        ' Ctrl+click reads and flips bit field 1 on its own.
        If My.Computer.Keyboard.CtrlKeyDown Then
            power_to_bitfield(CBool(Not bitfield_to_power(1)), 1)
        Else
            ' -1 reads bit field 0 alone, whereas 0 would return the combined state of both bit
            ' fields.
            power_to_bitfield(CBool(Not bitfield_to_power(-1)), 0)
        End If
    End Sub
   
    Public Property _pdlogic1 As Boolean
        Get
            Return _pdActiveLogic1
        End Get
        Set(value As Boolean)
            _pdActiveLogic1 = value
        End Set
    End Property
End Class
