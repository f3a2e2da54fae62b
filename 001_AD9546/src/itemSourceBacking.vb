' Recolours the control's outline, inner curve and border shapes with one brush per group. Each
' setter builds a fixed array of shapes and assigns the same brush to each one. The border setter
' also sets Fill, so its shapes become solid.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class itemSourceBacking
    Inherits UserControl

    Sub setOutlineColor(ByVal _c As SolidColorBrush)
        For Each s As Shapes.Shape In New Shapes.Shape() {outlineTop, outlineCurveTopLeft, outlineCurveTopRight, outlineCurveBottomLeft, outlineCurveBottomRight}
            s.Stroke = _c
        Next
    End Sub

    Sub setInlineColor(ByVal _c As SolidColorBrush)
        For Each s As Shapes.Shape In New Shapes.Shape() {inlineCurveTopRight}
            s.Stroke = _c
        Next
    End Sub

    Sub setBorderColor(ByVal _c As SolidColorBrush)
        For Each s As Shapes.Shape In New Shapes.Shape() {borderLeft, borderTop, borderBottom, borderCurveTopRight}
            s.Stroke = _c
            s.Fill = _c
        Next
    End Sub


End Class
