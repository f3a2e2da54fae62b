' Two WPF expander panels built on baseLevel switch between a collapsed control and a larger
' expanded view. Each keeps an _expanded flag and calls Update_Visibility after changing it to
' show or hide the expanded parts. The size and offset setters call Update_size, which places
' those parts relative to _hOff and _vOff. RenderView must run first: it builds the gradient
' brush, styles the children and, in baseLevelExpander, adds them to MainGrid in drawing order.
' baseLevelExpander opens when its group box or label is clicked, and closes when its esc item is
' clicked or the expand rectangle loses touch capture.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Shapes
''' <summary>
''' Holds only the esc item and has no mouse handlers of its own, so its state changes only through
''' _compressed and extExpansion.
''' </summary>
Public Class baseWizExpander
    Inherits baseLevel
    Protected _expanded As Boolean = False
    Protected WithEvents _esc As itemEsc = New itemEsc()
    ''' <summary>
    ''' Identifier compared in extExpansion; several panels left at the default 0 will never
    ''' collapse one another.
    ''' </summary>
    Protected _index As UShort = 0
    Protected _expW As Double = 300.0
    Protected _expH As Double = 300.0
    Protected tempfill As RadialGradientBrush
    Protected _vOff As Double = 0.0
    Protected _hOff As Double = 0.0
#Region "Rendering"
    Protected Overrides Sub RenderView(ByVal cv As Canvas)
        MyBase.RenderView(cv)
        ' The brush is rebuilt on every RenderView and kept in tempfill for Update_fill overrides;
        ' the radius of 1.0 spreads the gradient across the whole filled area.
        tempfill = New RadialGradientBrush
        tempfill.GradientStops.Add(New GradientStop(Brushes.WhiteSmoke.Color, 0.243))
        tempfill.GradientStops.Add(New GradientStop(Brushes.LightGray.Color, 0.821))
        tempfill.GradientStops.Add(New GradientStop(ColorConverter.ConvertFromString("#FFECEEF0"), 0.448))
        tempfill.GradientStops.Add(New GradientStop(ColorConverter.ConvertFromString("#FFF5F6F7"), 0.354))
        tempfill.RadiusX = 1.0
        tempfill.RadiusY = 1.0
        _esc.Width = 20.0
        ' Loops over a one-item array so more items can share the same alignment settings.
        For Each el As itemEsc In {_esc}
            el.HorizontalAlignment = HorizontalAlignment.Left
            el.VerticalAlignment = Windows.VerticalAlignment.Top
        Next
        ' Inline colour is set before the fill and visibility pass, so the esc item is coloured
        ' before it first appears.
        setInlineColor(Brushes.White)
        Update_fill()
        Update_Visibility()
    End Sub
    ''' <summary>
    ''' Empty hook for derived classes; tempfill is usable here only after RenderView has assigned
    ''' it.
    ''' </summary>
    Protected Overridable Sub Update_fill()

    End Sub
    Protected Overrides Sub Update_size()
        MyBase.Update_size()
        ' Puts the esc item at the right edge of the expanded width plus the control width. With
        ' _expW 300, _ctrlw 100 and an esc width of 20, the left margin is 379. The negative right
        ' and bottom margins mirror left and top, so the item shifts without its layout slot
        ' shrinking.
        _esc.Margin = New Thickness(_expW + _ctrlw - _esc.Width - 1.0, _vOff + 1.0, -(_expW + _ctrlw - _esc.Width - 1.0), -(_vOff + 1.0))
    End Sub
    Protected Overridable Sub Update_Visibility()
        Dim v_s As Visibility
        If _expanded Then
            v_s = Windows.Visibility.Visible
        Else
            ' Hidden rather than Collapsed, so the esc item keeps its layout space while it is not
            ' shown.
            v_s = Windows.Visibility.Hidden
        End If
        _esc.Visibility = v_s
    End Sub
#End Region
#Region "Properties"
    Public Overridable Sub setOutlineColor(ByVal _c As System.Windows.Media.SolidColorBrush)
        _esc.setOutlineColor(_c)
    End Sub
    Public Overridable Sub setInlineColor(ByVal _c As System.Windows.Media.SolidColorBrush)
        _esc.setInlineColor(_c)
    End Sub
    Public Overridable Sub setBorderColor(ByVal _c As System.Windows.Media.SolidColorBrush)
        _esc.setBorderColor(_c)
    End Sub
    ''' <summary>
    ''' A call with an index other than this panel's closes the panel. A call with the same index
    ''' leaves the state as it is, and this method never opens the panel.
    ''' </summary>
    Public Overridable Sub extExpansion(ByVal index As UShort)
        If index <> _index Then
            _expanded = False
            Update_Visibility()
        End If
    End Sub
    Public Overridable Sub extCollapse(ByVal index As UShort)
        'nothing needed here
    End Sub
    Public Property Index As UShort
        Get
            Return _index
        End Get
        Set(ByVal value As UShort)
            _index = value
        End Set
    End Property
    ''' <summary>
    ''' Inverse of _expanded; setting it refreshes visibility at once, so no separate update call is
    ''' needed.
    ''' </summary>
    Public Property _compressed As Boolean
        Get
            Return Not _expanded
        End Get
        Set(ByVal value As Boolean)
            _expanded = Not value
            Update_Visibility()
        End Set
    End Property
    ''' <summary>
    ''' Each set of this and the other size or offset properties recomputes the layout straight
    ''' away, even if the value is unchanged.
    ''' </summary>
    Public Overridable Property _expandedWidth As Double
        Get
            Return _expW
        End Get
        Set(ByVal value As Double)
            _expW = value
            Update_size()
        End Set
    End Property
    Public Overridable Property _expandedHeight As Double
        Get
            Return _expH
        End Get
        Set(ByVal value As Double)
            _expH = value
            Update_size()
        End Set
    End Property
    Public Overridable Property verticalOffset As Double
        Get
            Return _vOff
        End Get
        Set(ByVal value As Double)
            _vOff = value
            Update_size()
        End Set
    End Property
    Public Overridable Property horizontalOffset As Double
        Get
            Return _hOff
        End Get
        Set(ByVal value As Double)
            _hOff = value
            Update_size()
        End Set
    End Property
#End Region
End Class
''' <summary>
''' Full expander that draws its own framed expanded area, header and esc item over a collapsed
''' group box, and toggles itself with mouse and touch handlers.
''' </summary>
Public Class baseLevelExpander
    Inherits baseLevel
    Public WithEvents _collapsed As New GroupBox
    Protected _expanded As Boolean = False
    ''' <summary>
    ''' _outline and _inline are thin frame lines; _expand is the thick filled body that they frame.
    ''' </summary>
    Protected _outline As New Rectangle
    Protected _inline As New Rectangle
    Protected WithEvents _expand As New Rectangle
    Protected WithEvents _esc As New itemEsc
    Protected WithEvents _label As New Label
    Protected _header As New itemHeader
    Protected _expW As Double = 300.0
    Protected _expH As Double = 300.0
    Protected tempfill As RadialGradientBrush
    Protected _vOff As Double = 0.0
    Protected _hOff As Double = 0.0


#Region "Rendering"
    Protected Overrides Sub RenderView(ByVal cv As Canvas)
        MyBase.RenderView(cv)
        'set line types
        For Each e As Rectangle In {_expand, _outline, _inline}
            e.UseLayoutRounding = True
            e.RadiusX = 1.0
            e.RadiusY = 1.0
            e.HorizontalAlignment = HorizontalAlignment.Left
            e.VerticalAlignment = Windows.VerticalAlignment.Top
        Next
        'set group line types
        For Each g As GroupBox In {_collapsed}
            g.UseLayoutRounding = True
            g.HorizontalAlignment = HorizontalAlignment.Left
            g.VerticalAlignment = Windows.VerticalAlignment.Top
        Next

        'set gradient
        tempfill = New RadialGradientBrush
        tempfill.GradientStops.Add(New GradientStop(Brushes.WhiteSmoke.Color, 0.243))
        tempfill.GradientStops.Add(New GradientStop(Brushes.LightGray.Color, 0.821))
        tempfill.GradientStops.Add(New GradientStop(ColorConverter.ConvertFromString("#FFECEEF0"), 0.448))
        tempfill.GradientStops.Add(New GradientStop(ColorConverter.ConvertFromString("#FFF5F6F7"), 0.354))
        tempfill.RadiusX = 1.0
        tempfill.RadiusY = 1.0

        'set stroke
        _expand.StrokeThickness = 7.0
        _outline.StrokeThickness = 1.0
        _inline.StrokeThickness = 1.0
        _esc.Width = 20.0

        'set collapsed style
        _collapsed.Focusable = False
        _collapsed.Cursor = Cursors.Hand
        _collapsed.BorderBrush = Brushes.Black
        _collapsed.FontWeight = System.Windows.FontWeights.DemiBold
        For Each el As baseExpanderItem In {_header, _esc}
            el.HorizontalAlignment = HorizontalAlignment.Left
            el.VerticalAlignment = Windows.VerticalAlignment.Top
        Next

        For Each ch As Label In {_label}
            ch.HorizontalAlignment = HorizontalAlignment.Left
            ch.VerticalAlignment = Windows.VerticalAlignment.Top
            ch.Visibility = Windows.Visibility.Visible
            ch.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
            ch.VerticalContentAlignment = Windows.VerticalAlignment.Center
            ch.Cursor = Cursors.Hand
            ch.FontWeight = System.Windows.FontWeights.Bold
            ch.FontSize = 18.0
        Next

        ' Grid children with equal ZIndex are drawn in the order they are added, so the group box
        ' sits at the bottom and the header is drawn on top of everything.
        MainGrid.Children.Add(_collapsed)
        MainGrid.Children.Add(_label)
        MainGrid.Children.Add(_expand)
        MainGrid.Children.Add(_inline)
        MainGrid.Children.Add(_esc)
        MainGrid.Children.Add(_outline)
        MainGrid.Children.Add(_header)

        ' White inline stroke is the default; callers can override it later through
        ' setInlineColor.
        setInlineColor(Brushes.White)
        Update_fill()
        Update_Visibility()
    End Sub
    Protected Overridable Sub Update_fill()
        ' Only the expand body and the collapsed group box get the gradient; the frame rectangles
        ' stay unfilled.
        For Each r As Rectangle In {_expand}
            r.Fill = tempfill
        Next
        For Each g As GroupBox In {_collapsed}
            g.Background = tempfill
        Next
    End Sub
    Protected Overrides Sub Update_size()
        MyBase.Update_size()
        For Each r As Rectangle In {_expand, _outline, _inline}
            ' Rectangles take twice the stored size: with _expW and _expH at 300, each starts as a
            ' 600 by 600 square shifted by the offsets.
            r.Width = 2.0 * _expW
            r.Height = 2.0 * _expH
            r.Margin = New Thickness(_hOff, _vOff, -_hOff, -_vOff)
        Next
        _inline.Width -= 12.0
        _inline.Height -= 12.0
        _inline.Margin = New Thickness(_hOff + 6.0, _vOff + 6.0, -_hOff - 6.0, -_vOff - 6.0)
        ' The collapsed group box always matches the base control size, whatever the expanded size
        ' is.
        _collapsed.Width = _ctrlw
        _collapsed.Height = _ctrlh
        ' Left margin is the expand width minus the esc width, for example 600 - 20 + _hOff = 580
        ' + _hOff, which puts the esc item in the top-right corner.
        _esc.Margin = New Thickness(_expand.Width - _esc.Width + _hOff, _vOff, -_hOff, -_vOff)
        ' Moving the top up by the header height places the header just above the expanded area
        ' instead of over it.
        _header.Margin = New Thickness(_hOff, _vOff - _header._height, -_hOff, -_vOff + _header._height)
    End Sub
    Protected Overridable Sub Update_Visibility()
        Dim v_s As Visibility
        If _expanded Then
            v_s = Visibility.Visible
        Else
            v_s = Visibility.Hidden
        End If
        _esc.Visibility = v_s
        ' The group box and label are never hidden here, so they stay in place beneath the
        ' expanded view.
        _header.Visibility = v_s
        For Each el As Rectangle In {_expand, _outline, _inline}
            el.Visibility = v_s
        Next
    End Sub
#End Region
#Region "Properties"
    'color options
    Public Overridable Sub setOutlineColor(ByVal _c As System.Windows.Media.SolidColorBrush)
        _outline.Stroke = _c
        _header.setOutlineColor(_c)
        _esc.setOutlineColor(_c)
    End Sub
    Public Overridable Sub setInlineColor(ByVal _c As System.Windows.Media.SolidColorBrush)
        _inline.Stroke = _c
        _header.setInlineColor(_c)
        _esc.setInlineColor(_c)
    End Sub
    Public Overridable Sub setBorderColor(ByVal _c As System.Windows.Media.SolidColorBrush)
        _expand.Stroke = _c
        _header.setBorderColor(_c)
        _esc.setBorderColor(_c)
    End Sub
    Public Property _compressed As Boolean
        Get
            Return Not _expanded
        End Get
        Set(ByVal value As Boolean)
            _expanded = Not value
            Update_Visibility()
        End Set
    End Property
    Public Overridable Property _expandedWidth As Double
        Get
            Return _expW
        End Get
        Set(ByVal value As Double)
            _expW = value
            Update_size()
        End Set
    End Property
    Public Overridable Property _expandedHeight As Double
        Get
            Return _expH
        End Get
        Set(ByVal value As Double)
            _expH = value
            Update_size()
        End Set
    End Property
    Public Overridable Property verticalOffset As Double
        Get
            Return _vOff
        End Get
        Set(ByVal value As Double)
            _vOff = value
            Update_size()
        End Set
    End Property
    Public Overridable Property horizontalOffset As Double
        Get
            Return _hOff
        End Get
        Set(ByVal value As Double)
            _hOff = value
            Update_size()
        End Set
    End Property
    ''' <summary>
    ''' Changing the header width does not call Update_size, because the header margin depends only
    ''' on its height.
    ''' </summary>
    Public Overridable Property _headerWidth As Double
        Get
            Return _header._width
        End Get
        Set(ByVal value As Double)
            _header._width = value
        End Set
    End Property
    Public Overridable Property _headerText As String
        Get
            Return _header.Title.Content
        End Get
        Set(ByVal value As String)
            ' Writes the same text to the expanded header and to the collapsed group box caption,
            ' which keeps the two views in step; the getter reads only the header.
            _header.Title.Content = value
            _collapsed.Header = value
        End Set
    End Property
#End Region
#Region "Mouse Events"
    ''' <summary>
    ''' A click on either the collapsed box or the label opens the panel; it does not collapse other
    ''' panels.
    ''' </summary>
    Protected Overridable Sub collapsed_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles _collapsed.MouseLeftButtonDown, _label.MouseLeftButtonDown
        _expanded = True
        Update_Visibility()
    End Sub
    Protected Overridable Sub esc_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles _esc.MouseLeftButtonDown
        _expanded = False
        Update_Visibility()
    End Sub
    ''' <summary>
    ''' Collapses when the thick body loses touch capture, so a touch interaction that ends off the
    ''' body closes the panel.
    ''' </summary>
    Protected Overridable Sub auto_collapse(sender As Object, e As RoutedEventArgs) Handles _expand.LostTouchCapture
        _expanded = False
        Update_Visibility()
    End Sub
#End Region
End Class
