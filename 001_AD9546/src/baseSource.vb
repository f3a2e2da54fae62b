' Rectangular source box that holds one frequency per selectable input and shows the text for the
' selected input in its center. Each Frequency call stores the value at its index and rechecks
' errors. Only a change to the selected input (_index) is passed on through Update_nets_freq, and
' Fout reports that input.
Imports System.Windows.Controls, System.Windows.Media, System.Windows.Shapes, System.Windows.Input

Public Class baseSource
    Inherits baseRect

    Public _text() As String = {"", ""}

    Public _sourcebfs() As String = {}

    Protected WithEvents textDisplay As New Label
    Protected Overrides Sub RenderView(cv As Canvas)
        ' Set before the base render runs, so the base code already sees index 1 while rendering.
        _net_io_lindex = 1
        MyBase.RenderView(cv)
        textDisplay.FontSize = 12
        textDisplay.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        textDisplay.VerticalAlignment = System.Windows.VerticalAlignment.Center
        textDisplay.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center
        textDisplay.VerticalContentAlignment = System.Windows.VerticalAlignment.Center
        textDisplay.Content = _text(_index)
        MainGrid.Children.Add(textDisplay)
        textDisplay.Cursor = Cursors.Arrow
        block.Cursor = Cursors.Arrow
        block.ToolTip = "Click to toggle source."
    End Sub
    Public Overrides Sub Frequency(_fin As Double, index As UInt16)
        _frequency(index) = _fin
        ' The check always uses index 0, whichever input changed.
        error_check(0)
        If index = _index Then Update_nets_freq()
    End Sub
    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        textDisplay.Foreground = fgstroke
    End Sub
    Protected Overrides Function Fout() As Double
        Return _frequency(_index)
    End Function
    Protected Overrides Sub Update_size()
        MyBase.Update_size()
    End Sub
End Class
