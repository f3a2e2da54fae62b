' Draws a wire-crossing hop, a short line with a half-circle bump, at a fixed size in vertical or
' horizontal orientation. Changing the Orientation dependency property redraws the geometry and
' pins the control's minimum, maximum and actual size. rotate is overridden to do nothing, so the
' base angle cannot turn the hop. After each base Update_fill, the stroke is copied from fgstroke.
' OnSizeChanged sizes and offsets ttBorder to the fixed dimensions instead of the measured ones.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes

Public Class net_hop
    Inherits baseNet


#Region "declarations"

    'on the hop path
    Protected PART_HopPath As New Path()

    ''' <summary>
    ''' These starting values match the default vertical orientation, 6 wide and 10 high.
    ''' </summary>
    Dim fixedWidth As Double = 6
    Dim fixedHeight As Double = 10

#End Region

#Region "dependency properties"

    ''' <summary>
    ''' Defaults to Vertical; each change calls OnOrientationPropertyChanged.
    ''' </summary>
    Public Shared ReadOnly orientationProperty As DependencyProperty =
DependencyProperty.Register("Orientation", GetType(Orientation),
GetType(net_hop),
                            New PropertyMetadata(Orientation.Vertical, AddressOf OnOrientationPropertyChanged))
#End Region


#Region "constructor"


    Public Sub New()

        InitializeComponent()

        Me.RenderView(MainCanvas)

    End Sub

#End Region


#Region "functions"


    Protected Overrides Sub RenderView(cv As Canvas)


        PART_HopPath.StrokeThickness = 1

        PART_HopPath.Stroke = fgstroke

        'setup main grid and canvas
        Me.MainGrid.HorizontalAlignment = Windows.HorizontalAlignment.Center
        Me.MainGrid.VerticalAlignment = Windows.VerticalAlignment.Center

        ' This is called directly because the property callback does not fire for the default
        ' value, so without this call no geometry or size would be set.
        ChangeOrientation(Me, Orientation)


        Me.Update_fill()


        ' Inserting at index 0 places the hop path beneath any other children of MainGrid.
        Me.MainGrid.Children.Insert(0, PART_HopPath)
        cv.Children.Add(Me.MainGrid)


        cv.HorizontalAlignment = Windows.HorizontalAlignment.Left
        cv.VerticalAlignment = Windows.VerticalAlignment.Center

        Me.Cursor = Cursors.Arrow

    End Sub


    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        PART_HopPath.Stroke = fgstroke
    End Sub

    Protected Overrides Sub rotate()
    End Sub


    Protected Overridable Sub DrawHop(ByVal o As Orientation)

        If o = Orientation.Vertical Then
            PART_HopPath.Data = VerticalHop()
        Else
            PART_HopPath.Data = HorizontalHop()
        End If


    End Sub


    ''' <summary>
    ''' The line runs from y=5 to y=-5 at x=4.5.
    ''' The arc spans y=4 to y=-4. The 1x1 radius is too small for that 8-unit span, so WPF scales
    ''' it up to 4, a half circle.
    ''' </summary>
    Private Shared Function VerticalHop() As PathGeometry

        Dim rtn As New PathGeometry()
        Dim pf As New PathFigure()


        Dim xo As Double = 4.5
        Dim yo As Double = -5

        pf.StartPoint = New Point(xo, 10 + yo)
        pf.Segments.Add(New PolyLineSegment(New Point() {New Point(xo, 9 + yo)}, True))
        pf.Segments.Add(New ArcSegment(New Point(xo, 1 + yo), New Size(1, 1), 0, False, SweepDirection.Clockwise, True))
        pf.Segments.Add(New PolyLineSegment(New Point() {New Point(xo, 0 + yo)}, True))
        rtn.Figures.Add(pf)


        Return rtn
    End Function


    ''' <summary>
    ''' Goes from (0,1) to (1,1), then arcs to (9,1), then ends at (10,1). The arc's 8-unit span
    ''' scales the 1x1 radius up to 4, a half circle. The total length of 10 matches the horizontal
    ''' fixed width.
    ''' </summary>
    Private Shared Function HorizontalHop() As PathGeometry


        Dim rtn As New PathGeometry()
        Dim pf As New PathFigure()

        Dim xo As Double = 0
        Dim yo As Double = 1
        pf.StartPoint = New Point(xo, yo)
        pf.Segments.Add(New PolyLineSegment(New Point() {New Point(1 + xo, yo)}, True))
        pf.Segments.Add(New ArcSegment(New Point(9 + xo, yo), New Size(1, 1), 0, False, SweepDirection.Clockwise, True))
        pf.Segments.Add(New PolyLineSegment(New Point() {New Point(10 + xo, yo)}, True))
        rtn.Figures.Add(pf)

        Return rtn

    End Function

    ''' <summary>
    ''' Vertical sets the size to 6 wide by 10 high; horizontal sets it to 10 wide by 8 high.
    ''' Setting min, max and actual size to the same value stops layout from stretching the hop.
    ''' _height is also set so base code sees the same height.
    ''' </summary>
    Protected Shared Sub ChangeOrientation(ByVal ctrl As net_hop, ByVal o As Orientation)
        ctrl.DrawHop(o)

        If o = Orientation.Vertical Then
            ctrl.fixedHeight = 10
            ctrl.fixedWidth = 6
        Else
            ctrl.fixedHeight = 8
            ctrl.fixedWidth = 10
        End If

        ctrl.MinHeight = ctrl.fixedHeight
        ctrl.MaxHeight = ctrl.fixedHeight
        ctrl._height = ctrl.fixedHeight
        ctrl.Height = ctrl.fixedHeight

        ctrl.MaxWidth = ctrl.fixedWidth
        ctrl.MinWidth = ctrl.fixedWidth
        ctrl.Width = ctrl.fixedWidth

    End Sub

    ''' <summary>
    ''' Width is always the fixed width plus 2. The vertical height gets 2 extra and a shift of
    ''' (2,-6); the horizontal height stays as is, with a shift of (2,-5). Marking the event handled
    ''' stops the base size handling.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(ByVal e As System.Windows.SizeChangedEventArgs)

        ttBorder.Width = fixedWidth + 2
        If Orientation = Orientation.Vertical Then
            ttBorder.Height = fixedHeight + 2
            ttBorder.RenderTransform = New TranslateTransform(2, -6)
        Else
            ttBorder.Height = fixedHeight
            ttBorder.RenderTransform = New TranslateTransform(2, -5)
        End If

        e.Handled = True
    End Sub
#End Region

#Region "properties"

    Public Property Orientation() As Orientation
        Get
            ' The stored value is converted through Integer and back to the Orientation enum on
            ' return.
            Return CInt(GetValue(orientationProperty))
        End Get
        Set(ByVal value As Orientation)
            SetValue(orientationProperty, value)
        End Set
    End Property
#End Region

#Region "dependency properties"

    Public Shared Sub OnOrientationPropertyChanged(ByVal source As DependencyObject,
                                              ByVal e As DependencyPropertyChangedEventArgs)
        Dim myControl As net_hop = TryCast(source, net_hop)
        ' Redraws only when the value actually differs.
        If e.NewValue <> e.OldValue Then
            ChangeOrientation(myControl, CType(e.NewValue, Orientation))
        End If
    End Sub
#End Region

End Class
