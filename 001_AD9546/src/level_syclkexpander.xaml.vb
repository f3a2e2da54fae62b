' Provides the system-clock version of the level expander, opening a level_sys_clk panel from a
' collapsed button and label. It shares the flow of the channel expander: base-class mechanics,
' overridden fill, size and visibility, and Shared Expanding or Collapsing events carrying an
' identifier. These Shared events belong to this class, separate from those of the channel
' expander. Colours always come from palette entry 0 (Crimson), whatever _ch holds.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation

Public Class level_SysClkExpander
    Inherits baseLevelExpander

    Public Shared Event Collapsing(senderCh As UInt16)
    Public Shared Event Expanding(senderCh As UInt16)
    ''' <summary>
    ''' Identifier sent with the Shared events and compared in extExpansion; it is not used to pick
    ''' a palette entry.
    ''' </summary>
    Protected _ch As UInt16 = 64
    Protected _brushes As System.Windows.Media.SolidColorBrush() = New System.Windows.Media.SolidColorBrush() {Brushes.Crimson, Brushes.OrangeRed, Brushes.OliveDrab, Brushes.Orange} 'palette ofr RankedColor Gradient
    Public level As New level_sys_clk

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)

        'label
        _label.Width = 150
        _label.Height = 80
        ' Set once here, since no setter changes the identifier or recolours the label later.
        _label.Foreground = _brushes(0)

        MainGrid.Children.Add(level)

    End Sub
    ''' <summary>
    ''' The sys-clk panel is shown only while _expanded is true; otherwise it is hidden but keeps
    ''' its space.
    ''' </summary>
    Protected Overrides Sub Update_Visibility()

        MyBase.Update_Visibility()
        'called whenever Visibility changes to update fill related settings

        level.Visibility = If(_expanded, Visibility.Visible, Visibility.Hidden)

    End Sub

    ''' <summary>
    ''' Uses _brushes(0) instead of _ch, because _ch is 64 and indexing the four-entry palette with
    ''' it would throw.
    ''' </summary>
    Protected Overrides Sub Update_fill()
        tempfill = New RadialGradientBrush 'set fill for the baseclass items
        tempfill.GradientStops.Add(New GradientStop(Brushes.WhiteSmoke.Color, 0.2))
        tempfill.GradientStops.Add(New GradientStop(_brushes(0).Color, 1.0))
        tempfill.RadiusX = 1.0
        tempfill.RadiusY = 1.0
        For Each item In {_collapsed}
            item.Background = tempfill
        Next

        tempfill = New RadialGradientBrush
        tempfill.GradientStops.Add(New GradientStop(Brushes.WhiteSmoke.Color, 0.243))
        tempfill.GradientStops.Add(New GradientStop(Brushes.LightGray.Color, 0.821))
        tempfill.GradientStops.Add(New GradientStop(ColorConverter.ConvertFromString("#FFECEEF0"), 0.448))
        tempfill.GradientStops.Add(New GradientStop(ColorConverter.ConvertFromString("#FFF5F6F7"), 0.354))
        tempfill.RadiusX = 1.0
        tempfill.RadiusY = 1.0
        For Each item In {_expand}
            item.Fill = tempfill
        Next

        setBorderColor(Brushes.DarkTurquoise)
        setOutlineColor(Brushes.Black)


    End Sub


    ''' <summary>
    ''' Unlike the channel expander, this override leaves MainCanvas size to the base class and only
    ''' places the level panel at the base offsets.
    ''' </summary>
    Protected Overrides Sub Update_size()
        'positioning all elements is correct, with _hoff, _voff, _w, _h setup in base class

        MyBase.Update_size()
        'set size and position for component specific items
        level.Margin = New Thickness(_hOff, _vOff, 0, 0)

    End Sub
    ''' <summary>
    ''' Hides the button and label unless index equals 64, so this control stays visible only when
    ''' it is the one expanding.
    ''' </summary>
    Public Sub extExpansion(index As UInt16)
        If Not index = _ch Then
            For Each itm As UIElement In {_collapsed, _label}
                itm.Visibility = Visibility.Hidden
            Next
        End If
    End Sub
    ''' <summary>
    ''' Restores the button and label after any expander collapses.
    ''' </summary>
    Public Sub extCollapse()
        For Each itm As UIElement In {_collapsed, _label}
            itm.Visibility = Visibility.Visible
        Next
    End Sub
    Protected Overrides Sub collapsed_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles _collapsed.MouseLeftButtonDown, _label.MouseLeftButtonDown
        MyBase.collapsed_MouseLeftButtonDown(sender, e)
        RaiseEvent Expanding(_ch)
    End Sub
    ''' <summary>
    ''' Both the escape click and the loss of touch capture on the expanded shape raise Collapsing
    ''' with the same identifier.
    ''' </summary>
    Protected Overrides Sub esc_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles _esc.MouseLeftButtonDown
        MyBase.esc_MouseLeftButtonDown(sender, e)
        RaiseEvent Collapsing(_ch)
    End Sub
    Protected Overrides Sub auto_collapse(sender As Object, e As RoutedEventArgs) Handles _expand.LostTouchCapture
        MyBase.auto_collapse(sender, e)
        RaiseEvent Collapsing(_ch)
    End Sub

End Class
