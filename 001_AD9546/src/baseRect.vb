' Base for rectangular blocks: a slightly rounded rectangle centered in the grid, filled and
' stroked from the block colors and resized to the block's width and height.
Imports System.Windows.Controls, System.Windows.Media, System.Windows, System.Windows.Shapes


Public Class baseRect
    Inherits baseBlock

    Public WithEvents block As New Rectangle

    Protected Overrides Sub RenderView(cv As Canvas)
        MyBase.RenderView(cv)
        block.UseLayoutRounding = True
        block.StrokeThickness = 1
        block.RadiusX = 1
        block.RadiusY = 1
        block.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        block.VerticalAlignment = System.Windows.VerticalAlignment.Center
        MainGrid.Children.Add(block)
    End Sub
    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        block.Fill = bgfill
        block.Stroke = fgstroke
    End Sub
    Protected Overrides Sub Update_size()
        block.Width = _ctrlw
        block.Height = _ctrlh
    End Sub
End Class
