' Draws a rectangle labelled as a charge pump, with text that scales with the width and follows
' the foreground colour. The first name in _cpbf is read at initialisation and whenever it
' changes. A value of 0 counts as the True case; any other value is remembered in _cpstate.
Imports System.Windows
Imports System.Windows.Controls

Public Class baseCp
    Inherits baseRect

    ''' <summary>
    ''' Chr(13) splits the caption over two lines.
    ''' </summary>
    Protected _text As String = "Charge" & Chr(13) & " Pump"
    ''' <summary>
    ''' Last nonzero value read from the bitfield, starting at 3.
    ''' </summary>
    Protected _cpstate As UInt16 = 3
    Public _cpbf() As String = {}
    Protected textDisplay As New Label
    Protected Overrides Sub RenderView(cv As Canvas)
        MyBase.RenderView(cv)
        textDisplay.FontSize = 12
        textDisplay.HorizontalAlignment = Windows.HorizontalAlignment.Center
        textDisplay.VerticalAlignment = Windows.VerticalAlignment.Center
        textDisplay.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
        textDisplay.VerticalContentAlignment = Windows.VerticalAlignment.Center
        textDisplay.Padding = New Thickness(0)
        textDisplay.Content = _text
        MainGrid.Children.Add(textDisplay)
        textDisplay.Cursor = Input.Cursors.Arrow
    End Sub
    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        textDisplay.Foreground = fgstroke
    End Sub
    Protected Overrides Sub Update_size()
        MyBase.Update_size()
        ' Replaces the size set in RenderView; a width of 48 gives 12.
        textDisplay.FontSize = _ctrlw / 4
    End Sub

    Private Function bitfield_to_tristate() As Object
        Dim _State As UInt16
        Try
            _State = DevCommWrapper.GetBitfieldValueBuffer(_cpbf(0))
        Catch ex As System.IndexOutOfRangeException
            _State = _cpstate 'leave it alone on error
        End Try
        ' 0 returns True; every other value is remembered and returns False.
        Select Case _State
            Case 0 : Return True
            Case Else : _cpstate = _State : Return False
        End Select
    End Function

    ''' <summary>
    ''' True writes hex "0", otherwise _cpstate in hex; an empty _cpbf is silently ignored.
    ''' </summary>
    Private Sub tristate_to_bitfield(bool As Boolean)
        Try
            If bool Then
                DevCommWrapper.SetBitfield(_cpbf(0), Conversion.Hex(0))
            Else
                DevCommWrapper.SetBitfield(_cpbf(0), Conversion.Hex(_cpstate))
            End If
        Catch ex As System.IndexOutOfRangeException
        End Try
    End Sub
    Public Overrides Sub initializeBFStates(Optional update As Boolean = False)
        ' The returned flag is discarded; the call only refreshes _cpstate.
        bitfield_to_tristate()
        MyBase.initializeBFStates(update)
    End Sub
    Protected Overrides Sub associateBitfields()
        linkBitfields(New String()() {_powerbf, _cpbf})
    End Sub
    Protected Overrides Sub bitfield_changed_operations(name As String)
        MyBase.bitfield_changed_operations(name)
        If _cpbf.Contains(name) Then bitfield_to_tristate()
    End Sub
End Class
