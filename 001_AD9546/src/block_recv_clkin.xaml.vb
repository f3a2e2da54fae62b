' Clock-input receiver whose click toggles one of two power bitfields: a plain click uses index 0
' and Ctrl+click uses index 1. Reading and writing use the same inversion. Index 1 is always
' inverted, and index 0 is inverted only when _pdActiveLogic is set. A toggle therefore reads the
' logical power state, negates it and writes it back, flipping the raw bit. A missing bitfield at
' either index falls back to IsPowered on read and is skipped on write.
Imports DortaTor.Hardware.Clock.Components
Imports System.Windows


Partial Public Class block_recv_clkin
    Inherits baseRecv

#Region "Subs"


    Public Sub New()
        InitializeComponent()
        RenderView(MainCanvas)

    End Sub

    Protected Overrides Sub Update_tooltip()

        ToolTip = "Click to toggle dpll reference enable." + vbCr + "Ctrl + Click to toggle reference pd." + vbCr + "Freq range: " + Validator.displaystringunits(_fmin, 0) + " - " + Validator.displaystringunits(_fmaxLimit, 0)

    End Sub

    ' toggle power when clicked
    Protected Overrides Sub _togglepower()
        ' The Ctrl state is read at click time to choose the bitfield index.
        If My.Computer.Keyboard.CtrlKeyDown Then
            power_to_bitfield(Not bitfield_to_power(1), 1)
        Else
            power_to_bitfield(Not bitfield_to_power(0))
        End If
    End Sub

    Protected Overrides Function bitfield_to_power(Optional ByVal _i% = 0)
        Dim _bool As Boolean

        Try
            ' If _powerbf has no entry at _i, the current IsPowered state is used before any
            ' inversion.
            _bool = DevCommWrapper.GetBitfieldValueBuffer(_powerbf(_i)) <> 0
        Catch ex As System.IndexOutOfRangeException
            _bool = IsPowered
        End Try
        ' If index 1 reads 1, _bool is True and the method returns False (unpowered).
        If _i = 1 Then
            Return Not _bool
        Else
            If _pdActiveLogic Then
                Return Not _bool
            Else
                Return _bool
            End If
        End If
    End Function

    Protected Overrides Sub power_to_bitfield(ByVal [bool] As Boolean, Optional ByVal _i% = 0)
        ' Index 1 is always written inverted, and index 0 when _pdActiveLogic is set, matching the read side.
        If _i = 1 Then
            [bool] = Not [bool]
        ElseIf _pdActiveLogic Then
            [bool] = Not [bool]
        End If
        Try
            ' Writes "1" for True and "0" for False, after the inversion above.
            DevCommWrapper.SetBitfield(_powerbf(_i), Hex(Convert.ToInt16([bool])))
        Catch ex As System.IndexOutOfRangeException
        End Try

    End Sub


#End Region

End Class
