' Recolors three groups of shapes declared in the paired XAML markup, one method per group, so
' callers can set the outline, inline and border colours separately.
Imports System.Windows
Imports System.Windows.Media

Public Class itemSysclkBacking
    Public Sub setOutlineColor(_c As SolidColorBrush)
        For Each g As Shapes.Shape In {outlineTop, outlineCurveTopLeft, outlineCurveTopRight, _
                        outlineCurveBottomLeft, outlineCurveBottomRight}
            g.Stroke = _c

        Next
    End Sub
    Public Sub setInlineColor(_c As SolidColorBrush)
        For Each g As Shapes.Shape In {inlineCurveTopRight}
            g.Stroke = _c

        Next
    End Sub
    Public Sub setBorderColor(_c As SolidColorBrush)
        For Each g As Shapes.Shape In {borderLeft, borderTop, borderBottom, borderCurveTopRight}
            g.Stroke = _c
            ' Unlike the other two groups, border shapes also take the brush as their fill, not
            ' only as their stroke.
            g.Fill = _c
        Next
    End Sub
End Class
