' Builds a WPF expander for one channel: a collapsed button and label that open a level_channel
' panel, coloured from a four-entry palette picked by the channel number. The base class handles
' the expand and collapse mechanics; the overrides here add the channel-specific fill, size,
' visibility and a shared Expanding or Collapsing event carrying the channel number. Because the
' events are Shared, a single handler receives them from every instance. The handler can then call
' extExpansion or extCollapse on the other instances to hide or restore their collapsed buttons.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation

Public Class level_ChannelExpander
    Inherits baseLevelExpander

    Public Shared Event Collapsing(senderCh As UInt16)
    Public Shared Event Expanding(senderCh As UInt16)
    Protected _ch As UInt16 = 0
    ''' <summary>
    ''' Indexed by _ch in Update_fill and the channel setter, so channel must stay in 0..3; for
    ''' example channel = 4 throws an index error.
    ''' </summary>
    Protected _brushes As System.Windows.Media.SolidColorBrush() = New System.Windows.Media.SolidColorBrush() {Brushes.CornflowerBlue, Brushes.OrangeRed, Brushes.OliveDrab, Brushes.Orange} 'palette ofr RankedColor Gradient
    Public level As New level_channel


    ''' <summary>
    ''' RenderView runs before the label is resized and the level panel is added to MainGrid, so
    ''' those two steps act on elements the base class has already built.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)

        'label
        _label.Width = 130
        _label.Height = 40


        MainGrid.Children.Add(level)
    End Sub

    ''' <summary>
    ''' The level panel is hidden rather than collapsed, so it keeps its layout space while the
    ''' expander is closed.
    ''' </summary>
    Protected Overrides Sub Update_Visibility()

        MyBase.Update_Visibility()
        'called whenever Visibility changes to update fill related settings

        level.Visibility = If(_expanded, Visibility.Visible, Visibility.Hidden)

    End Sub

    ''' <summary>
    ''' The collapsed button gets a radial blend from WhiteSmoke at offset 0.2 to the channel's
    ''' palette colour at the rim. The expanded shape gets a fixed light-grey blend that does not
    ''' depend on the channel.
    ''' </summary>
    Protected Overrides Sub Update_fill()

        tempfill = New RadialGradientBrush 'set fill for the baseclass items
        tempfill.GradientStops.Add(New GradientStop(Brushes.WhiteSmoke.Color, 0.2))
        tempfill.GradientStops.Add(New GradientStop(_brushes(_ch).Color, 1.0))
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
    ''' The level panel is offset by the same _hOff and _vOff margins the base class computed, and
    ''' the canvas takes the full control size.
    ''' </summary>
    Protected Overrides Sub Update_size()
        'positioning all elements is correct, with _hoff, _voff, _w, _h setup in base class

        MyBase.Update_size()
        'set size and position for component specific items
        level.Margin = New Thickness(_hOff, _vOff, 0, 0)
        MainCanvas.Width = _ctrlw
        MainCanvas.Height = _ctrlh
    End Sub

    ''' <summary>
    ''' Hides this control's collapsed button and label when a different channel expands; the
    ''' expanding channel itself is left as it is.
    ''' </summary>
    Public Sub extExpansion(index As UInt16)
        If Not index = _ch Then
            For Each itm As UIElement In {_collapsed, _label}
                itm.Visibility = Visibility.Hidden
            Next
        End If
    End Sub
    Public Sub extCollapse()
        For Each itm As UIElement In {_collapsed, _label}
            itm.Visibility = Visibility.Visible
        Next
    End Sub

    ''' <summary>
    ''' Channel number of this control, used to select channel specific palette
    ''' </summary>
    Public Property channel() As UInt16
        Get
            Return _ch
        End Get
        Set(ByVal ch As UInt16)
            _ch = ch
            level.Channel = ch
            'set palette
            Dim chBrush = _brushes(_ch)
            tempfill = New RadialGradientBrush
            tempfill.GradientStops.Add(New GradientStop(Brushes.WhiteSmoke.Color, 0.0))
            tempfill.GradientStops.Add(New GradientStop(_brushes(_ch).Color, 1.0))
            tempfill.RadiusX = 1.0
            tempfill.RadiusY = 1.0
            _label.Foreground = _brushes(_ch)
            Update_fill()
        End Set
    End Property

    Protected Overrides Sub collapsed_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles _collapsed.MouseLeftButtonDown, _label.MouseLeftButtonDown
        MyBase.collapsed_MouseLeftButtonDown(sender, e)
        ' Raised after the base handler, so listeners see the control already expanding; the
        ' channel number tells them which instance sent it.
        RaiseEvent Expanding(_ch)
    End Sub
    Protected Overrides Sub esc_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles _esc.MouseLeftButtonDown
        MyBase.esc_MouseLeftButtonDown(sender, e)
        RaiseEvent Collapsing(_ch)
    End Sub
    Protected Overrides Sub auto_collapse(sender As Object, e As RoutedEventArgs) Handles _expand.LostTouchCapture
        MyBase.auto_collapse(sender, e)
        RaiseEvent Collapsing(_ch)
    End Sub


End Class
