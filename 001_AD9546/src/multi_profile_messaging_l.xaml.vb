' Two expander item controls that extend baseExpanderItem: after the base applies a color or size,
' each pushes it onto its own XAML shapes. The header control fixes its height at 15 and
' repositions its shapes from the width _ctrlw. The escape control only recolors its inline curve
' and its border shapes.
Imports System.Windows
Imports System.Windows.Media

Public Class itemHeader
    Inherits baseExpanderItem

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView(Me.MainCanvas)

        ' Height is assigned before Update_size so any sizing done there reads 15.
        _ctrlh = 15
        Update_size()

    End Sub

    Protected Overrides Sub Update_size()
        MyBase.Update_size()

        ' Left margin +_ctrlw with right margin -_ctrlw moves the shape right by the control width
        ' without shrinking its layout slot; for _ctrlw = 100 the margins are 100 and -100, so it
        ' sits just past the container.
        Me.trailPoly.Margin = New Windows.Thickness(_ctrlw, 0, -_ctrlw, 0)
        Me.outlineCurveRight.Margin = New Windows.Thickness(_ctrlw, 0, -_ctrlw, 0)
        Me.bottomCover.Margin = New Windows.Thickness(_ctrlw, 0, -_ctrlw, 0)

        Me.container.Width = _ctrlw

        ' The top outline stops 2 units short of the width while the inline bottom runs 7 past it;
        ' for _ctrlw = 100 the endpoints are 98 and 107.
        Me.outlineTop.X2 = _ctrlw - 2
        Me.inlineBottom.X2 = _ctrlw + 7

        Me.Title.Width = _ctrlw

    End Sub

    Public Overrides Sub setOutlineColor(ByVal _c As SolidColorBrush)
        MyBase.setOutlineColor(_c)
        For Each item As Shapes.Shape In {Me.outlineTop, Me.outlineCurveLeft, Me.outlineCurveRight}
            item.Stroke = _c
        Next
    End Sub
    Public Overrides Sub setInlineColor(ByVal _c As SolidColorBrush)
        MyBase.setInlineColor(_c)
        For Each item As Shapes.Shape In {Me.inlineBottom, Me.inlineCurveLeft}
            item.Stroke = _c
        Next
    End Sub
    Public Overrides Sub setBorderColor(ByVal _c As SolidColorBrush)
        MyBase.setBorderColor(_c)
        ' Border shapes get the color as both stroke and fill, so they draw as solid blocks.
        For Each item As Shapes.Shape In {Me.container, Me.trailPoly, Me.bottomCover}
            item.Stroke = _c
            item.Fill = _c
        Next
    End Sub

    Public Sub setHeaderColor(ByVal _c As SolidColorBrush)
        Title.Foreground = _c
    End Sub
End Class

Public Class itemEsc
    Inherits baseExpanderItem

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Overrides Sub setInlineColor(ByVal _c As Media.SolidColorBrush)
        MyBase.setInlineColor(_c)
        ' Only the single inline curve takes the inline color here.
        For Each item As Shapes.Shape In {Me.inlineCurve}
            item.Stroke = _c
        Next
    End Sub
    Public Overrides Sub setBorderColor(ByVal _c As SolidColorBrush)
        MyBase.setBorderColor(_c)
        For Each item As Shapes.Shape In {Me.container, Me.coverLeft, Me.coverRight}
            item.Stroke = _c
            item.Fill = _c
        Next
    End Sub
End Class
