' Draws a filled, outlined circle whose diameter is _ctrlw. The circle is never turned with a
' transform: a rotation instead moves the start and end points of the fill gradient and repaints,
' and rotate does nothing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes

Public Class baseCircle
    Inherits baseBlock

    Protected WithEvents block As New Ellipse

    Public Sub New()
    End Sub
    Protected Overrides Sub RenderView(cv As Canvas)
        MyBase.RenderView(cv)
        block.UseLayoutRounding = True
        block.StrokeThickness = 1
        block.HorizontalAlignment = Windows.HorizontalAlignment.Center 'don't want borders to fuzz 
        block.VerticalAlignment = Windows.VerticalAlignment.Center
        MainGrid.Children.Add(block)
    End Sub
    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        block.Fill = bgfill
        block.Stroke = fgstroke
    End Sub
    Protected Overrides Sub rotate()
    End Sub
    Protected Overrides Sub Update_size()
        ' Both dimensions come from _ctrlw, so the shape stays circular and _ctrlh is ignored.
        block.Width = _ctrlw
        block.Height = _ctrlw
    End Sub
    Public Overridable Property _radius As Double
        Get
            Return _ctrlw / 2
        End Get
        Set(ByVal value As Double)
            ' A radius of 15 gives _ctrlw 30.
            _ctrlw = 2 * value
            Update_size()
            rotate()
        End Set
    End Property
    'reimplements _rotation: alteration of FillStart
    Public Overrides Property _rotation() As Double
        'gets and sets _angle for rotation
        Get
            Return _angle
        End Get
        Set(ByVal value As Double)
            If value <> _angle Then
                ' The negated value is stored, so the getter returns the opposite sign of what was
                ' set.
                _angle = -value
                ' Start and end are opposite points on a circle of radius 0.5 around the centre;
                ' at _angle 0 the gradient runs from (0.5, 0) to (0.5, 1), and at -90 it runs from
                ' (0, 0.5) to (1, 0.5).
                _fillstart.X = 0.5 * (1 + Math.Sin(_angle * Math.PI / 180))
                _fillstart.Y = 0.5 * (1 - Math.Cos(_angle * Math.PI / 180))
                _fillend.X = 0.5 * (1 - Math.Sin(_angle * Math.PI / 180))   '< always 1 - _fillstart.X
                _fillend.Y = 0.5 * (1 + Math.Cos(_angle * Math.PI / 180))
                Update_fill()
                rotate()
            End If
        End Set
    End Property
End Class
