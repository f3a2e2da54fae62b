' Divider block whose bitfield stores a power-of-two exponent rather than the divide value. Reads
' raise 2 to the stored field, and writes store log base 2 of the rounded divider.
Imports System.Windows

Class block_divider_exp
    Inherits baseDivider

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Insert code required on object creation below this point.
        RenderView(MainCanvas)

    End Sub

    'Valid values for divider: 1, 2, 4, 8, ...
    Protected Overrides Sub Update_tooltip()
        Dim str As String = ("Divides: ")
        ' The exponent bounds are log base 2 of the rounded limits. With limits 1 and 8 the
        ' tooltip reads "Divides: 1, 2, 4, 8."
        Dim maxExp As Integer = Math.Log(Math.Round(_divmaximum), 2)
        Dim minExp As Integer = Math.Log(Math.Round(_divminimum), 2)

        For i As Integer = minExp To maxExp - 1
            str += (2 ^ (i)).ToString + ", "
        Next

        str += (2 ^ (maxExp)).ToString + "."
        Me.ToolTip = ("Click to interface." + (Global.Microsoft.VisualBasic.ChrW(13)) + "Press Enter to latch divide value." + (Global.Microsoft.VisualBasic.ChrW(13)) + str + (Global.Microsoft.VisualBasic.ChrW(13)) + "Freq range: ") + AD9546.Validator.displaystringunits(_fmin, 0) + " - " + AD9546.Validator.displaystringunits(_fmaxLimit, 0)
    End Sub

    Public Overrides Function bitfield_to_divide() As Object
        Dim val As Integer = DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(0))
        ' A stored field of 3 reads back as a divider of 8.
        Return 2 ^ val
    End Function

    Public Overrides Sub divide_to_bitfield(ByVal val As Double)
        ' A divider of 8 is written as hex 3. A value that is not a power of two is written as the
        ' nearest exponent, so 6 stores 3.
        DevCommWrapper.SetBitfield(_dividebfs(0), Hex(Math.Round(Math.Log(Math.Round(val), 2))))
    End Sub

End Class
