' Draws a circle symbol (from baseCircle) with one period of a sine wave inside it. The wave
' shares the circle's stroke color and is redrawn whenever the size changes.
Imports System.Windows.Controls, System.Windows.Media, System.Windows.Shapes, System.Windows, System.Windows.Media.Animation, System.Windows.Input

Public Class baseOsc
    Inherits baseCircle

    Protected WithEvents _sineplot As New Polyline
    Protected Overrides Sub RenderView(cv As Canvas)
        MyBase.RenderView(cv)
        'set line shape properties
        draw_sine()
        _sineplot.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        _sineplot.VerticalAlignment = System.Windows.VerticalAlignment.Center
        Me.Focusable = False
        MainGrid.Children.Add(_sineplot)
    End Sub
    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        _sineplot.Stroke = fgstroke
    End Sub
    Protected Overrides Sub Update_size()
        MyBase.Update_size()
        draw_sine()
    End Sub
    Private Sub draw_sine()
        _sineplot.Points.Clear()
        ' Samples every 2 units of width and halves x, so the wave fills a square half the
        ' control's width; with _ctrlw 40, 21 points run from x 0 to 20 with y from 0 to 20, and
        ' at loop x 10 theta is -π/2, so screen x 5 sits at the top, y 0.
        For x As Integer = 0 To _ctrlw Step 2
            Dim theta_in As Double = (-x) * 2 * Math.PI / _ctrlw
            Dim screen_x As Double = x / 2
            Dim screen_y As Double = _ctrlw * (Math.Sin(theta_in) + 1) / 4
            Dim p As New Point(screen_x, screen_y)
            _sineplot.Points.Add(p)
        Next
    End Sub
End Class
