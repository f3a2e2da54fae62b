' Embedded divider that works in half steps, using a whole-part bitfield and a carry bitfield that
' adds 0.5. divide_to_bitfield splits a doubled value into its floored half and a carry set when
' the value is odd, so 5 gives whole 2 and carry 1. bitfield_to_divide reads that back as 2.5, and
' a whole part of 0 marks the entry unpowered and returns 1. extractValue doubles and rounds the
' typed number, so text 2.5 yields 5, and entryInput shows the divide with one decimal.
Partial Public Class block_divider_halfdiv_embedded
    Inherits baseDividerEmbedded


    Public Sub New()
        InitializeComponent()
        RenderView(MainCanvas)
    End Sub

    Protected Overrides Function extractValue() As Object
        Return Math.Abs(Math.Round(2 * Convert.ToDecimal(divEntry.Text.Trim(_symbol))))
    End Function

#Region "Update element contents"
    Public Overrides Sub entryInput(ByVal val As Double)

        If (val <> _divVal) Then
            _divVal = val
            Update_nets_freq()
        End If

        If (_symbol <> Nothing) Then
            divEntry.Text = _symbol & FormatNumber(_divVal, 1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
        Else
            divEntry.Text = FormatNumber(_divVal, 1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
        End If
    End Sub
#End Region

#Region "Input Element Updates"

#End Region

    Public Overrides Function bitfield_to_divide() As Object

        Dim result As Object
        Dim _wholePart As Double = GetBitfieldValueBuffer(_dividebfs(0))
        Dim _bitCarry As Boolean = GetBitfieldValueBuffer(_dividebfs(1))

        If _wholePart = 0 Then
            IsPowered = False
            result = 1
        Else
            If _bitCarry = True Then
                _wholePart += 0.5
            End If
            result = _wholePart
        End If

        Return result
    End Function
    Public Overrides Sub divide_to_bitfield(ByVal val As Double)
        Dim _bitCarry As UShort = 0

        If val Mod 2 > 0 Then
            _bitCarry = 1
        End If

        val = val / 2
        val = Math.Floor(val)

        SetBitfield(_dividebfs(0), Hex(val))
        SetBitfield(_dividebfs(1), Hex(_bitCarry))

    End Sub

#Region "EventHandlers"

#End Region

End Class
