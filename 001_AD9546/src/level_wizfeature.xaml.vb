' Draws an expandable panel: a checkbox header that, when pressed, shows a rounded two-layer
' outline with description text, and that collapses again from the _esc control or when the
' container loses touch capture. The overridden Update_size rebuilds both outline paths from the
' current _ctrlw, _ctrlh, _expW and _expH. The overridden Update_fill then colours the outlines
' through the overridden color setters. The _expanded flag, shared with the base class, decides
' which children show. Each mouse or touch change of that flag raises one of the two shared events
' carrying _index.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class level_wizFeature
    Inherits baseWizExpander

    '
    'events
    '

    Public Shared Event Collapsing(ByVal senderCh As UShort)
    ''' <summary>
    ''' Both events are Shared, so a handler attached once receives them from every instance; the
    ''' argument is the sending panel's _index.
    ''' </summary>
    Public Shared Event Expanding(ByVal senderCh As UShort)

    '
    'data
    '
    Public WithEvents _RbContainer As New Shapes.Path
    ''' <summary>
    ''' Holds only _description; Update_size places it inside the expanded body.
    ''' </summary>
    Protected _sp As New StackPanel
    ''' <summary>
    ''' _RbContainer is the outer L-shaped outline, filled with the border brush and stroked with
    ''' the outline brush. _RbInline is the same shape inset by 7.25 with a notch at its top-right,
    ''' filled with tempfill and stroked with the inline brush.
    ''' </summary>
    Protected _RbInline As New Shapes.Path

    ''' <summary>
    ''' Header checkbox; its Content backs the _Text property, and pressing it expands the panel.
    ''' </summary>
    Public WithEvents _collapsed As New CheckBox
    ''' <summary>
    ''' Sits just right of the checkbox and shows only while collapsed; clicking it also expands.
    ''' </summary>
    Public WithEvents _info As New itemInfo
    Protected _description As New TextBlock
    '
    'constructor
    '
    Public Sub New()
        Me.InitializeComponent()
        Me.RenderView(Me.MainCanvas)

        For Each CurrentShp In {_RbInline, _RbContainer}
            With CurrentShp
                .StrokeThickness = 1
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
                .VerticalAlignment = Windows.VerticalAlignment.Top
            End With
        Next

        For Each CurrentCtrl In {_collapsed}
            With CurrentCtrl
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
                .VerticalAlignment = Windows.VerticalAlignment.Top
                .Cursor = Cursors.Hand
            End With
        Next

        For Each CurrentCtrl In {_info}
            With CurrentCtrl
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
                .VerticalAlignment = Windows.VerticalAlignment.Top
                .Cursor = Cursors.Hand
            End With
        Next

        Me._sp.Children.Add(Me._description)

        For Each CurrentTB In {Me._description}
            With CurrentTB
                .HorizontalAlignment = Windows.HorizontalAlignment.Center
                .VerticalAlignment = Windows.VerticalAlignment.Top
                .FontSize = 10
                .TextAlignment = TextAlignment.Left
            End With
        Next

        For Each CurrentSP In {Me._sp}
            With CurrentSP
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
                .VerticalAlignment = Windows.VerticalAlignment.Top
            End With
        Next

        ' Children are added in drawing order, later ones on top: the inline outline covers the
        ' container and _esc, and the text, checkbox and info sit above both.
        With Me.MainGrid
            .Children.Add(Me._RbContainer)
            .Children.Add(Me._esc)
            .Children.Add(Me._RbInline)
            .Children.Add(Me._sp)

            .Children.Add(Me._collapsed)
            .Children.Add(Me._info)

        End With
    End Sub
    '
    ' overriden methods
    '
    Protected Overrides Sub Update_Visibility()
        MyBase.Update_Visibility()

        ' Expanded shows both outlines and the description and hides _info; collapsed is the exact
        ' reverse. _sp itself is never hidden, only its text.
        If _expanded Then
            For Each CurrentCtrl In {_RbContainer, _RbInline}
                CurrentCtrl.Visibility = Windows.Visibility.Visible
            Next

            For Each CurrentCtrl In {_description}
                CurrentCtrl.Visibility = Windows.Visibility.Visible
            Next

            For Each CurrentCtrl In {_info}
                CurrentCtrl.Visibility = Windows.Visibility.Collapsed
            Next
        Else
            For Each CurrentCtrl In {_RbContainer, _RbInline}
                CurrentCtrl.Visibility = Windows.Visibility.Collapsed
            Next

            For Each CurrentCtrl In {_description}
                CurrentCtrl.Visibility = Windows.Visibility.Collapsed
            Next

            For Each CurrentCtrl In {_info}
                CurrentCtrl.Visibility = Windows.Visibility.Visible
            Next
        End If
    End Sub

    Protected Overrides Sub Update_fill()
        MyBase.Update_fill()

        ' tempfill comes from the base after MyBase.Update_fill. The three setters below then
        ' reapply fixed brushes, so colors set earlier through them are overwritten on every fill
        ' update.
        For Each CurrentCtrl In {_RbInline}
            CurrentCtrl.Fill = tempfill
        Next

        setBorderColor(Brushes.DarkTurquoise)
        setOutlineColor(Brushes.Black)
        setInlineColor(Brushes.White)

    End Sub
    Protected Overrides Sub Update_size()
        MyBase.Update_size()

        Me._collapsed.Width = Me._ctrlw
        Me._collapsed.Height = Me._ctrlh
        ' Equal and opposite margins shift the checkbox 8 right and 9 down; _info uses the same
        ' pattern to sit 8 px past the checkbox's right edge.
        Me._collapsed.Margin = New Thickness(8, 9, -8, -9)
        Me._info.Margin = New Thickness(Me._ctrlw + 8, 2, -Me._ctrlw - 8, -2)
        ' The canvas covers only the collapsed header plus 40 px for _info.
        Me.MainCanvas.Width = Me._ctrlw + 40
        Me.MainCanvas.Height = Me._ctrlh

        ' _sp starts at x = _ctrlw, y = 20, the row where the inline notch ends, and stops 8 above
        ' _expH, inside the inline border at _expH - 7.25.
        Me._sp.Width = Me._expW
        Me._sp.Height = Me._expH - 28
        Me._sp.Margin = New Thickness(Me._ctrlw, 20, -Me._ctrlw, -20)

        Dim bulge, bw As Double
        Dim PF As PathFigure
        Dim PG As PathGeometry
        Dim xPx, yPx As UShort(,)
        Dim bulges As Double() = {0.0, 7.25}
        Dim arcPaths As Shapes.Path() = {_RbContainer, _RbInline}
        Dim p0, p1, p2 As Point
        Dim firstpx As UShort = 20 'must be evenly space, 4px
        bw = 4.0
        ' Container (bulge 0) takes 6 rows, inline (bulge 7.25) takes 8. Each row gives x from
        ' xPx and y from yPx for three points: a line runs to p0, then a Bezier bends
        ' through p1 into p2, rounding one corner by bw. With W = _ctrlw + _expW, container row 0
        ' is x {W-4, W, W}, y {0, 0, 4}, the top-right corner.
        For arcIndex As UShort = 0 To 1  '2 arcs
            bulge = bulges(arcIndex)
            PF = New PathFigure
            If arcIndex <> 0 Then
                ' CUShort rounds each coordinate to the nearest whole pixel, ties to even, so 7.25
                ' becomes 7 and 9.25 becomes 9. A value below -0.5 throws OverflowException: for
                ' example, _ctrlh - 11.25 when _ctrlh is 10.
                xPx = New UShort(,) {{CUShort(Me._ctrlw + Me._expW - bw / 2 - firstpx), CUShort(Me._ctrlw + Me._expW - firstpx), CUShort(Me._ctrlw + Me._expW - firstpx)}, _
                                        {CUShort(Me._ctrlw + Me._expW - firstpx), CUShort(Me._ctrlw + Me._expW - firstpx), CUShort(Me._ctrlw + Me._expW - firstpx + bw / 2)}, _
                                        {CUShort(Me._ctrlw + Me._expW - bulge - bw / 2), CUShort(Me._ctrlw + Me._expW - bulge), CUShort(Me._ctrlw + Me._expW - bulge)}, _
                                        {CUShort(Me._ctrlw + Me._expW - bulge), CUShort(Me._ctrlw + Me._expW - bulge), CUShort(Me._ctrlw + Me._expW - bulge - bw)}, _
                                        {CUShort(Me._ctrlw + bulge + bw), CUShort(Me._ctrlw + bulge), CUShort(Me._ctrlw + bulge)}, _
                                        {CUShort(Me._ctrlw + bulge), CUShort(Me._ctrlw + bulge), CUShort(Me._ctrlw + bulge - bw)}, _
                                        {CUShort(bulge + bw), CUShort(bulge), CUShort(bulge)}, _
                                        {CUShort(bulge), CUShort(bulge), CUShort(bulge + bw)}}
                ' Inline rows add a notch. Row 0 runs along y = 7 to x = W - 22 and bends down to
                ' (W - 20, 9). Row 1 descends x = W - 20 and turns to (W - 18, 20). Row 2 runs
                ' along y = 20 to the inset right edge near W - 7. The remaining rows follow the
                ' container's L, 7.25 inside it.
                yPx = New UShort(,) {{CUShort(bulge), CUShort(bulge), CUShort(bulge + bw / 2)}, _
                                        {CUShort(firstpx - bw / 2), firstpx, firstpx}, _
                                        {firstpx, firstpx, CUShort(firstpx + bw / 2)}, _
                                        {CUShort(Me._expH - bulge - bw), CUShort(Me._expH - bulge), CUShort(Me._expH - bulge)}, _
                                        {CUShort(Me._expH - bulge), CUShort(Me._expH - bulge), CUShort(Me._expH - bulge - bw)}, _
                                        {CUShort(Me._ctrlh - bulge + bw), CUShort(Me._ctrlh - bulge), CUShort(Me._ctrlh - bulge)}, _
                                        {CUShort(Me._ctrlh - bulge), CUShort(Me._ctrlh - bulge), CUShort(Me._ctrlh - bulge - bw)}, _
                                        {CUShort(bulge + bw), CUShort(bulge), CUShort(bulge)}}
            Else
                ' Container rows trace an L: along the top to W, down to _expH, left to x =
                ' _ctrlw, up to y = _ctrlh, left to 0 and back up. The header band of height
                ' _ctrlh spans the full width, with the body below it from _ctrlw to W.
                xPx = New UShort(,) {{CUShort(Me._ctrlw + Me._expW - bw - bulge), CUShort(Me._ctrlw + Me._expW - bulge), CUShort(Me._ctrlw + Me._expW - bulge)}, _
                                        {CUShort(Me._ctrlw + Me._expW - bulge), CUShort(Me._ctrlw + Me._expW - bulge), CUShort(Me._ctrlw + Me._expW - bulge - bw)}, _
                                        {CUShort(Me._ctrlw + bulge + bw), CUShort(Me._ctrlw + bulge), CUShort(Me._ctrlw + bulge)}, _
                                        {CUShort(Me._ctrlw + bulge), CUShort(Me._ctrlw + bulge), CUShort(Me._ctrlw + bulge - bw)}, _
                                        {CUShort(bulge + bw), CUShort(bulge), CUShort(bulge)}, _
                                        {CUShort(bulge), CUShort(bulge), CUShort(bulge + bw)}}
                yPx = New UShort(,) {{CUShort(bulge), CUShort(bulge), CUShort(bulge + bw)}, _
                                        {CUShort(Me._expH - bulge - bw), CUShort(Me._expH - bulge), CUShort(Me._expH - bulge)}, _
                                        {CUShort(Me._expH - bulge), CUShort(Me._expH - bulge), CUShort(Me._expH - bulge - bw)}, _
                                        {CUShort(Me._ctrlh - bulge + bw), CUShort(Me._ctrlh - bulge), CUShort(Me._ctrlh - bulge)}, _
                                        {CUShort(Me._ctrlh - bulge), CUShort(Me._ctrlh - bulge), CUShort(Me._ctrlh - bulge - bw)}, _
                                        {CUShort(bulge + bw), CUShort(bulge), CUShort(bulge)}}
            End If

            ' The bound 5 + 2 * arcIndex gives 6 rows for the container and 8 for the inline
            ' shape, matching the array heights.
            For segIndex As UShort = 0 To CUShort(5 + 2 * arcIndex)
                p0 = New Point(xPx(segIndex, 0), yPx(segIndex, 0))
                p1 = New Point(xPx(segIndex, 1), yPx(segIndex, 1))
                p2 = New Point(xPx(segIndex, 2), yPx(segIndex, 2))
                PF.Segments.Add(New LineSegment(p0, True))
                ' Using p0, where the line just ended, as the first control point starts the curve
                ' heading toward corner p1, continuing the line without a kink.
                PF.Segments.Add(New BezierSegment(p0, p1, p2, True))
            Next
            ' The start point is set only after the loop, to the last row's p2, so the first line
            ' runs from the end of the final corner and the outline closes on itself.
            PF.StartPoint = p2

            PG = New PathGeometry
            PG.Figures.Add(PF)
            ' Data is replaced on every size update, so both shapes always follow the current
            ' dimensions.
            arcPaths(arcIndex).Data = PG
        Next
    End Sub

    '
    'overriding parent's methods
    '
    Public Overrides Sub setOutlineColor(ByVal _c As SolidColorBrush)
        MyBase.setOutlineColor(_c)
        ' Each setter runs the base behaviour first, then mirrors the brush onto one path: outline
        ' stroke and border fill go to the container, inline stroke to the inline shape.
        _RbContainer.Stroke = _c
    End Sub
    Public Overrides Sub setInlineColor(ByVal _c As SolidColorBrush)
        MyBase.setInlineColor(_c)
        Me._RbInline.Stroke = _c
    End Sub

    Public Overrides Sub setBorderColor(ByVal _c As SolidColorBrush)
        MyBase.setBorderColor(_c)
        _RbContainer.Fill = _c
    End Sub
    Public Overrides Sub extExpansion(ByVal index As UShort)
        MyBase.extExpansion(index)

        ' On top of the base behaviour, this only hides _info; _expanded is not changed in this
        ' class and no event is raised, unlike the mouse handlers.
        For Each CurrentControl In {_info}
            CurrentControl.Visibility = Windows.Visibility.Collapsed
        Next
    End Sub

    Public Overrides Sub extCollapse(ByVal index As UShort)
        MyBase.extCollapse(index)

        ' Mirror of extExpansion: only _info is shown again, with no event.
        For Each CurrentControl In {_info}
            CurrentControl.Visibility = Windows.Visibility.Visible
        Next
    End Sub


    '
    'properties (interface)
    '
    Public Overridable Property _Text() As String
        Get
            ' Header text is stored as the checkbox's Content.
            Return CStr(_collapsed.Content)
        End Get

        Set(ByVal value As String)
            _collapsed.Content = value
        End Set
    End Property

    Public Overridable Property Description() As String
        Get
            Return _description.Text
        End Get
        Set(ByVal value As String)
            _description.Text = value
            ' Reruns the full layout, rebuilding both path geometries, each time the text is set.
            Me.Update_size()
        End Set
    End Property

    '
    'event handling
    '

    Protected Sub collapsed_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles _collapsed.PreviewMouseLeftButtonDown, _info.MouseLeftButtonDown
        ' Bound to the checkbox's tunnelling Preview event, so it runs before the CheckBox
        ' processes the press, and to _info's press. State and visibility are updated before
        ' Expanding is raised.
        _expanded = True
        Me.Update_Visibility()
        RaiseEvent Expanding(Me._index)
    End Sub
    Protected Sub esc_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles _esc.MouseLeftButtonDown
        ' State and visibility are updated before Collapsing is raised, so listeners see the panel
        ' already collapsed.
        _expanded = False
        Me.Update_Visibility()
        RaiseEvent Collapsing(Me._index)
    End Sub
    Protected Sub auto_collapse(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles _RbContainer.LostTouchCapture
        ' Losing touch capture on the container collapses the panel exactly as the _esc press
        ' does.
        _expanded = False
        Me.Update_Visibility()
        RaiseEvent Collapsing(Me._index)
    End Sub
End Class
