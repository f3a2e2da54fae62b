' Builds this output block's tooltip and routes clicks to caller-supplied delegates instead of
' writing power bit fields itself. A Ctrl-click calls ToggleModulatorEnable only when
' HasFeedbackTags is true; otherwise ToggleEnable runs, so both delegates must be assigned before
' the first click.
Option Explicit On
Option Infer On

Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports DortaTor.Devices.RegisterControls
Imports DortaTor.Devices.MemoryMap

Public Class block_buffer_out_ad9546
    Inherits baseBuffer
    Public ToggleEnable As UserToggleState
    Public ToggleModulatorEnable As UserToggleState
    Public Delegate Sub UserToggleState()
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)
    End Sub
    Protected Overrides Sub Update_tooltip()
        Dim toolTipText As String = ("Click to toggle receiver power state." & vbCr)
        If HasFeedbackTags() Then
            toolTipText &= ("Ctrl + Click to toggle Modulator Enable" & vbCr)
        End If
        toolTipText += (displaystringunits(_fmin, 0) + " - " + displaystringunits(_fmaxLimit, 0))
        ' The block and its channel label get the same text, so hovering either one shows the same
        ' hints.
        For Each b As Object In {block, chan_no}
            b.ToolTip = toolTipText
        Next
    End Sub
    Protected Overrides Sub _togglepower()
        If (My.Computer.Keyboard.CtrlKeyDown And HasFeedbackTags()) Then
            ToggleModulatorEnable.Invoke()
        Else
            ToggleEnable.Invoke()
        End If
    End Sub        
End Class
