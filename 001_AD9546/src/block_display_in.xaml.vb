' An editable block takes a frequency input. When the text box gets keyboard focus with Ctrl held,
' the block writes its power bitfield to the on level and then repaints its fill. The tooltip
' lists the click, Ctrl+click and Enter actions along with the allowed frequency range.
Imports System
Imports Clock.Components
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Synthesizer Main Frequency Input
''' </summary>
Partial Public Class block_display_in
    Inherits baseDisplay

#Region "Constructor"
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Me.RenderView(Me.MainCanvas)

        ' Add any initialization after the InitializeComponent() call.
        ' Unique Objects
        'Add Text Box, Setup Gradient Fill and Stroke Colors
        Me.block.Focusable = True
        ' Unlike display-only blocks, this text box accepts typing.
        Me.block.IsReadOnly = False

        Me.block.Foreground = Brushes.Blue

    End Sub

#End Region

#Region "Methods"
    Protected Overrides Sub Update_tooltip()
        Me.ToolTip = "Click to interface." +
                    ControlChars.Cr + "Ctrl + Click for auto power on." +
                    ControlChars.Cr + "Press Enter to latch freq input." +
                    ControlChars.Cr + "Freq range: " + Validator.displaystringunits(Me._fmin) + " - " + Validator.displaystringunits(Me._fmaxLimit)
    End Sub

    Protected Overrides Sub power_to_bitfield(ByVal [bool] As Boolean, Optional ByVal _i As Integer = 0)
        If Me._powerbf.Length > 0 Then
            ' The written value depends only on _pdActiveLogic, not on bool or _i: True writes "0"
            ' and False writes "1". Nothing is written when there is no power bitfield.
            DevCommWrapper.SetBitfield(Me._powerbf(0), Hex(Convert.ToInt16(Not (Me._pdActiveLogic))))
        End If
    End Sub
    Protected Overrides Sub divVal_GotKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles block.GotKeyboardFocus
        MyBase.divVal_GotKeyboardFocus(sender, e)
        ' The base focus handling runs first. A Ctrl press at focus time then also triggers the
        ' power write.
        If My.Computer.Keyboard.CtrlKeyDown = True Then
            Me.power_to_bitfield(True, 0)
        End If

        ' Runs on every focus, with or without Ctrl, so the fill is redrawn each time.
        Me.Update_fill()

    End Sub
#End Region
End Class
