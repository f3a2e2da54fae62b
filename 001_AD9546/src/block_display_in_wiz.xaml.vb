Imports System.Windows.Media

Public Class block_display_in_wiz
    Inherits baseDisplay

    ' update the tooltip... should be defined in the derived class for the application
    Protected Overrides Sub Update_tooltip()
        Me.ToolTip = "Click to interface." + Chr(13) + "Press Enter to latch freq input."
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        RenderView(MainCanvas)
        ' Add any initialization after the InitializeComponent() call.
        block.Focusable = True
        block.IsReadOnly = False
        block.Foreground = Brushes.Blue
    End Sub

    ' Display to device updates
    Protected Overrides Sub power_to_bitfield(ByVal [bool] As Boolean, Optional ByVal _i As Integer = 0)
        ' The argument is ignored; the value written depends only on _pdActiveLogic.
        DevCommWrapper.SetBitfield(_powerbf(0), Hex(Convert.ToInt16(Not _pdActiveLogic)))
    End Sub

    ' Cleanup user input, update dependents
    Protected Overrides Sub divVal_GotKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles block.GotKeyboardFocus
        MyBase.divVal_GotKeyboardFocus(sender, e)
        ' Holding Ctrl while the box takes focus writes the power bitfield.
        If My.Computer.Keyboard.CtrlKeyDown Then
            ' change to Wizulator control
            power_to_bitfield(True)
        End If
        ' Runs after the base handler so the fill reflects the state it just set.
        Update_fill()
    End Sub


End Class
