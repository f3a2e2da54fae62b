Imports System.Windows.Media

Public Class block_display_in_lbw
    Inherits baseDisplay

    ' frequency readback string, bitfield name
    Public _lbwbf() As String

    ' update the tooltip... should be defined in the derived class for the application
    Protected Overrides Sub Update_tooltip()
        ' Shows the same _fmin to _fmaxLimit range that lbw_to_bitfield accepts.
        Me.ToolTip = "Click to interface." + Chr(13) + "Press Enter to latch freq input." + Chr(13) + _
                    "BW range: " + displaystringunits(_fmin * Hz_to_MHz, 0) + " - " + displaystringunits(_fmaxLimit * Hz_to_MHz, 0)
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        RenderView(MainCanvas)
        ' Add any initialization after the InitializeComponent() call.
        block.Focusable = True
        block.IsReadOnly = False
        block.Foreground = Brushes.Blue

        ' override default.
        _dec = 2
    End Sub

    Public Overrides Sub Frequency(ByVal _fin As Double, ByVal index As UInt16)
        ' do not set incoming frequency to _fout - that represents designer required freq
        _frequency(index) = _fin             ' desired new frequency
        block.Text = displaystring(_fin, _dec)
        error_check()
        ' keep memory up to date
        Update_nets_freq()
    End Sub

    ' does nnothing
    Protected Overrides Function bitfield_to_power(Optional ByVal _i As Integer = 0)
        ' Always reports powered, so power state never limits this block.
        Return True
    End Function

    ' does nnothing
    Protected Overrides Sub power_to_bitfield(ByVal [bool] As Boolean, Optional ByVal _i As Integer = 0)
    End Sub


    ' Input freq update to bitfields
    Protected Overridable Sub lbw_to_bitfield(ByVal freq As Double, Optional ByVal _i As Integer = 0)
        Dim val As ULong = 0
        ' limit the range
        If (freq <= _fmaxLimit) And (freq >= _fmin) Then
            ' Stored in tenths. For example, 12.5 becomes 125 and is written as "7D". Values
            ' outside the range write nothing and raise no error.
            val = CULng(freq * 10)

            ' The same value goes to each of the first four names, so _lbwbf needs at least four
            ' entries.
            For indx As Integer = 0 To 3
                ' set each of the fields
                DevCommWrapper.SetBitfield(_lbwbf(indx), Hex(val))
            Next
        End If
    End Sub


    ' Cleanup user input, update dependents
    Protected Overrides Sub divVal_GotKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles block.GotKeyboardFocus
        MyBase.divVal_GotKeyboardFocus(sender, e)
        If My.Computer.Keyboard.CtrlKeyDown Then
            ' change to VCO control
            power_to_bitfield(True)
        End If
        Update_fill()
    End Sub


End Class
