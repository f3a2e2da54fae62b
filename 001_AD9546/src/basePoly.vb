' Base for triangular blocks: a right-pointing polygon whose points are rebuilt from the block's
' width and height, plus a transparent cover polygon given the same outline.
Imports System.Windows.Controls, System.Windows.Media, System.Windows, System.Windows.Shapes

Public MustInherit Class basePoly
    Inherits baseBlock

    protected _pts As New PointCollection
    Protected WithEvents block As New Polygon
    Protected WithEvents cover As New Polygon

    Protected Overrides Sub RenderView(cv As Canvas)
        MyBase.RenderView(cv)
        block.UseLayoutRounding = True
        block.StrokeThickness = 1
        block.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        block.VerticalAlignment = System.Windows.VerticalAlignment.Top
        MainGrid.Children.Add(block)
    End Sub
    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        block.Fill = bgfill
        block.Stroke = fgstroke
        cover.Fill = Brushes.Transparent
        cover.Stroke = Brushes.Transparent
    End Sub
    Protected Overrides Sub Update_size()
        _pts.Clear()
        _pts.Add(New Point(0, 0))
        _pts.Add(New Point(0, _ctrlh))
        ' The tip is at the middle of the right edge; a 40 by 20 block gives (0,0), (0,20) and
        ' (40,10).
        _pts.Add(New Point(_ctrlw, _ctrlh/2))
        block.Points = _pts
        cover.Points = _pts
    End Sub
End Class
