' Shows a lock indicator as a rounded rectangle with a black outline. Its radial gradient fill is
' green while powered and grey otherwise, and its corner radii follow the control size.
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Resources
Imports System.Windows.Markup
Imports Clock.Components.ViewModels
Imports Clock.Components.Windows
Imports Clock.Components.Behaviors
Imports System.Windows.Interactivity
Imports System.Windows
Imports DortaTor.Memory
Imports Newtonsoft.Json
Imports Microsoft.Win32

Public Class baseLock
    Inherits baseRect
#Region "object definitions"
    Protected lkfill As RadialGradientBrush
#End Region

    Protected Overrides Sub RenderView(ByVal cv As Canvas)
        MyBase.RenderView(cv)
        block.StrokeThickness = 0.75
        block.Stroke = Brushes.Black
    End Sub
    ''' <summary>
    ''' The base fill is not called. A new brush is built on every refresh, so the colours track the
    ''' current IsPowered value.
    ''' </summary>
    Public Overrides Sub Update_fill()
        lkfill = New RadialGradientBrush
        lkfill.GradientOrigin = New Point(0.4, 0.5)
        If IsPowered Then
            lkfill.GradientStops.Add(New GradientStop(Colors.LightGoldenrodYellow, 0.2))
            lkfill.GradientStops.Add(New GradientStop(Colors.Lime, 0.8))
            lkfill.GradientStops.Add(New GradientStop(Colors.Green, 1.0))
        Else
            lkfill.GradientStops.Add(New GradientStop(Colors.White, 0.2))
            lkfill.GradientStops.Add(New GradientStop(Colors.Gray, 0.8))
            lkfill.GradientStops.Add(New GradientStop(Colors.SlateGray, 1.0))
        End If
        block.Fill = lkfill
    End Sub
    Protected Overrides Sub update_size()
        MyBase.update_size()

        ' Using half the width and height as corner radii turns the rectangle into an ellipse,
        ' which is a circle at the default 300 by 300 size.
        block.RadiusX = _ctrlw / 2
        block.RadiusY = _ctrlh / 2
    End Sub

End Class
