' Shows a reference input block with an editable entry, and turns a latched input frequency into a
' period value that DevCommWrapper writes to a bitfield. Frequency hands the value to the base
' class first, then freq_to_bitfield stores the period for that input index. Gaining focus with
' Ctrl held also writes the power bitfield.
Imports System
Imports System.Text
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Controls

Partial Public Class block_display_in_ref
    Inherits baseDisplay

    ''' <summary>
    ''' Holds one period bitfield name per input index; freq_to_bitfield picks the entry by its
    ''' index argument.
    ''' </summary>
    Public _periodbf() As String

    Sub New()

        InitializeComponent()

        RenderView(MainCanvas)

        block.Focusable = True
        block.IsReadOnly = False

        block.Foreground = Brushes.Blue

    End Sub

    Protected Overrides Sub Update_tooltip()
        Me.ToolTip = ("Click to interface." + (Global.Microsoft.VisualBasic.ChrW(13)) + "Ctrl + Click for auto power on." + (Global.Microsoft.VisualBasic.ChrW(13)) + "Press Enter to latch freq input." + (Global.Microsoft.VisualBasic.ChrW(13)) + "Freq range: ") + AD9546.Validator.displaystringunits(_fmin, 0) + " - " + AD9546.Validator.displaystringunits(_fmaxLimit, 0)
    End Sub

    Public Overrides Sub Frequency(_fin As Double, index As UShort)

        MyBase.Frequency(_fin, index)

        freq_to_bitfield(_fin, index)
    End Sub

    'Power state input -> DevComm 
    Protected Overrides Sub power_to_bitfield(bool As Boolean, Optional ByVal _i As Integer = 0)

        ' Writes Not _pdActiveLogic as 0 or 1 in hex to the first power bitfield.
        DevCommWrapper.SetBitfield(_powerbf(0), Hex(System.Convert.ToInt16(Not (_pdActiveLogic))))

    End Sub

    Protected Overridable Sub freq_to_bitfield(freq As Double, Optional ByVal _i As Integer = 0)

        Dim period As UInt64 = 0

        ' Frequencies outside _fmin to _fmaxLimit write nothing, and the previous period stays in
        ' the bitfield.
        If (freq <= Me._fmaxLimit And freq >= _fmin) Then
            ' The period is 1e9 divided by freq, rounded to a whole number. For freq 10 that gives
            ' 100000000, which is sent as hex 5F5E100.
            period = System.Convert.ToUInt64(1000000000.0 / freq)

            DevCommWrapper.SetBitfield(Me._periodbf(_i), Hex(period))

        End If


    End Sub


    Protected Overrides Sub divVal_GotKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles block.GotKeyboardFocus

        MyBase.divVal_GotKeyboardFocus(sender, e)

        ' Holding Ctrl while the block takes focus also powers the input on.
        If My.Computer.Keyboard.CtrlKeyDown Then
            power_to_bitfield(True)
        End If

        Update_fill()

    End Sub

End Class
