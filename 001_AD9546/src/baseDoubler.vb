' Shows a frequency multiplier block with a factor of 2 by default, displayed read-only as the
' symbol followed by the value. Its output frequency is the input frequency times that factor. The
' text box sits in a Viewbox sized to the block that only shrinks text and never enlarges it, so
' long values still fit.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class baseDoubler
    Inherits baseRect


    Public _divVal As Double = 2.0
    Public _symbol As Char = Chr(120) 'x character

    Public WithEvents divEntry As New TextBox
    Protected divViewBox As New Viewbox

    Protected Overrides Sub RenderView(ByVal cv As Canvas)
        MyBase.RenderView(cv)


        divEntry.BorderThickness = New Thickness(0, 0, 0, 0)
        divEntry.FontSize = 14.0

        divEntry.Background = Brushes.Transparent

        divEntry.HorizontalAlignment = HorizontalAlignment.Center
        divEntry.VerticalAlignment = VerticalAlignment.Center

        divEntry.HorizontalContentAlignment = HorizontalAlignment.Center
        divEntry.VerticalContentAlignment = VerticalAlignment.Center

        divEntry.Text = _symbol + _divVal.ToString
        divEntry.IsReadOnly = True
        divEntry.Focusable = False

        'note:
        'text scaling
        'http://stackoverflow.com/questions/669106/scale-textbox-text-to-fit-its-size

        divViewBox.Width = _ctrlw
        divViewBox.Height = _ctrlh
        divViewBox.StretchDirection = StretchDirection.DownOnly

        divViewBox.Child = divEntry
        MainGrid.Children.Add(divViewBox)

        divEntry.Cursor = Input.Cursors.Arrow
    End Sub

    Public Overrides Sub Update_fill()
        MyBase.Update_fill()

        divEntry.Foreground = fgstroke

        ' This runs after the base fill, so the focus outline replaces the block's normal stroke.
        If divEntry.IsKeyboardFocused Then
            block.Stroke = Media.Brushes.DeepSkyBlue
        End If
    End Sub

    Protected Overrides Function Fout() As Double
        ' With 10 at the current input index and the default factor of 2, the output is 20.
        Return _frequency(_index) * _divVal
    End Function

    Protected Overrides Sub Update_size()
        MyBase.Update_size()
        divViewBox.Width = _ctrlw
        divViewBox.Height = _ctrlh

        ' The text box is at least the block's size, so short values still fill the Viewbox area.
        divEntry.MinWidth = _ctrlw
        divEntry.MinHeight = _ctrlh
    End Sub

End Class
