' Draws a loop-filter symbol over the rectangle block from baseRect. Two lines are added to
' MainGrid when the view is rendered, take the foreground stroke whenever the fill is refreshed,
' and are resized as fixed fractions of the control width and height.
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Resources
Imports System.Windows.Markup
Imports System.Windows.Shapes
Imports Clock.Components.ViewModels
Imports Clock.Components.Windows
Imports Clock.Components.Behaviors
Imports System.Windows.Interactivity
Imports System.Windows
Imports DortaTor.Memory
Imports Newtonsoft.Json
Imports Microsoft.Win32

Public Class baseLf
    Inherits baseRect

#Region "object definitions"
    Protected WithEvents line_horizontal As New Line,
                            line_angle As New Line

#End Region
    Protected Overrides Sub RenderView(ByVal cv As Canvas)
        MyBase.RenderView(cv)

        line_horizontal.HorizontalAlignment = HorizontalAlignment.Center
        line_horizontal.VerticalAlignment = VerticalAlignment.Center
        line_horizontal.StrokeStartLineCap = PenLineCap.Round
        line_horizontal.StrokeEndLineCap = PenLineCap.Round
        line_horizontal.StrokeThickness = 1

        line_angle.HorizontalAlignment = HorizontalAlignment.Center
        line_angle.VerticalAlignment = VerticalAlignment.Center
        line_angle.StrokeStartLineCap = PenLineCap.Round
        line_angle.StrokeEndLineCap = PenLineCap.Round
        line_angle.StrokeThickness = 1

        ' The lines are added after MyBase.RenderView, so they are later Grid children and draw
        ' over the base rectangle.
        MainGrid.Children.Add(line_horizontal)
        MainGrid.Children.Add(line_angle)
    End Sub
    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        line_horizontal.Stroke = fgstroke
        line_angle.Stroke = fgstroke
    End Sub
    Protected Overrides Sub update_size()
        MyBase.update_size()
        ' At the default 300 by 300 size, the horizontal line is 112.5 wide with margins 0, 15,
        ' 52.5, 112.5. The angled line runs to (52.5, 112.5) with a left margin of 112.5 and a top
        ' margin of 15.
        line_horizontal.X2 = _ctrlw * 0.375
        line_horizontal.Margin = New Thickness(0, _ctrlh * 0.05, _ctrlw * 0.175, _ctrlh * 0.375)

        line_angle.X2 = _ctrlw * 0.175
        line_angle.Y2 = _ctrlh * 0.375
        line_angle.Margin = New Thickness(_ctrlw * 0.375, _ctrlh * 0.05, 0, 0)
    End Sub



End Class
