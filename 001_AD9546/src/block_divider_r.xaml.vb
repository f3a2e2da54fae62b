''' <summary>
''' Converts an R divider value to and from two device bitfields: a raw divide count and a flag that
''' doubles it, with an optional offset of one on the stored count.
''' </summary>
Public Class block_divider_r
    Inherits baseDivider

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        RenderView(MainCanvas)
        ' Add any initialization after the InitializeComponent() call.
    End Sub


#Region "Device Specific Parts"

    Public Overrides Function bitfield_to_divide() As Object
        Dim _d As Double = DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(0))
        If DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(1)) Then
            ' range 2-32 is 0-30
            If _divoffset Then
                ' Example: a raw value of 5 with the doubling flag and the offset gives (5 + 1) *
                ' 2 = 12.
                Return (_d + 1) * 2
            Else
                Return _d * 2
            End If
        Else
            If _divoffset Then
                Return (_d + 1)
            Else
                Return _d
            End If
        End If
    End Function

    Public Overrides Sub divide_to_bitfield(ByVal val As Double)
        ' Above 700, the doubling flag is set and half the value is stored, so 12 becomes 5 with
        ' the offset. Otherwise the flag is cleared and the value is stored as it is, less one
        ' with the offset.
        If _frequency(_index) > 700 Then
            ' 0.35 - 1.4 GHz - 350-700 is lower side of offset
            DevCommWrapper.SetBitfield(_dividebfs(1), Hex(1))
            If _divoffset Then
                DevCommWrapper.SetBitfield(_dividebfs(0), Hex((val / 2) - 1))

            Else
                DevCommWrapper.SetBitfield(_dividebfs(0), Hex(val / 2))
            End If
        Else
            ' 140-350 MHz
            DevCommWrapper.SetBitfield(_dividebfs(1), Hex(0))
            If _divoffset Then
                DevCommWrapper.SetBitfield(_dividebfs(0), Hex(val - 1))

            Else
                DevCommWrapper.SetBitfield(_dividebfs(0), Hex(val))
            End If
        End If
    End Sub

#End Region
End Class
