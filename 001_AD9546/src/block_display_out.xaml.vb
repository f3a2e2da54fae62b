' A read-only output box that shows a frequency and takes its colours from the power and error
' state. It is drawn into MainCanvas and cannot get focus, so it only shows values. Update_fill
' picks the gradient and brushes, and Frequency stores the value and writes the text between two
' error checks.
Imports System.Windows
Imports System.Windows.Controls

Public Class block_display_out
    Inherits baseDisplay

    Sub New()
        InitializeComponent()
        RenderView(MainCanvas)
        block.Focusable = False
        block.IsReadOnly = True
        block.Cursor = Windows.Input.Cursors.Arrow
    End Sub

    Protected Overrides Sub Update_tooltip()
        Me.ToolTip = "Freq range: " + Validator.displaystringunits(_fmin, 0) + " - " + Validator.displaystringunits(_fmaxLimit, 0)
    End Sub

    Public Overrides Sub Update_fill()
        bgfill = New Media.LinearGradientBrush
        bgfill.StartPoint = _fillstart
        bgfill.EndPoint = _fillend
        Dim tfg As Media.Brush
        
        ' Powered with no error leaves one white stop, so the fill is solid white and the border
        ' and text are both black. An error adds a salmon end and turns both red.
        If IsPowered Then
            bgfill.GradientStops.Add(New Media.GradientStop(Media.Colors.White, 0.5))
            If _error Then
                bgfill.GradientStops.Add(New Media.GradientStop(Media.Colors.Salmon, 1))
                fgstroke = Media.Brushes.Red
                tfg = fgstroke
            Else
                fgstroke = Media.Brushes.Black 'LawnGreen
                tfg = Media.Brushes.Black
            End If
        Else
            ' Unpowered uses a three-stop grey ramp and grey brushes, whatever the error flag
            ' says.
            bgfill.GradientStops.Add(New Media.GradientStop(Media.Colors.WhiteSmoke, 0)) ' Whitesmoke looks like (0.7 * white + 0.3 * black)
            bgfill.GradientStops.Add(New Media.GradientStop(Media.Colors.LightGray, 0.5)) 'Gray (0.5 * white + 0.5 * black)
            bgfill.GradientStops.Add(New Media.GradientStop(Media.Colors.Gray, 1)) 'DarkGray (0.3 * white + 0.7 * black)
            fgstroke = Media.Brushes.Gray
            tfg = fgstroke
            
        End If

        block.Background = bgfill
        block.BorderBrush = fgstroke
        block.Foreground = tfg
    End Sub

    Public Overrides Sub Frequency(ByVal _fin As Double, ByVal index As UShort)
        ' The number is kept at slot index, but the text always shows _fin.
        _frequency(index) = _fin
        error_check(0) 'check if the input entry is within range
        block.Text = Validator.displaystring(_fin, _dec)
        error_check(0) 'update the output entry based on if error
    End Sub


End Class
