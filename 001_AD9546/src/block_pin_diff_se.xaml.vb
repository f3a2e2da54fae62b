''' <summary>
''' Pin block whose power reads as on when its first power bitfield is zero. If no power bitfield
''' exists, it falls back to the current IsPowered state.
''' </summary>
Public Class block_pin_se_diff
    Inherits basePin

    Public Sub New()
        InitializeComponent()

        Me.RenderView(MainCanvas)

    End Sub

    Protected Overrides Function bitfield_to_power(Optional ByVal _i As Int32 = 0)
        Try

            If CInt(DevCommWrapper.GetBitfieldValueBuffer(_powerbf(0))) = 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As System.IndexOutOfRangeException
            Return IsPowered
        End Try
    End Function
End Class
