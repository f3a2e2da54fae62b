' Draws a differential buffer symbol: two parallel legs, a round pin with a text label at the end
' of each leg, and a channel label. RenderView builds the shapes once and adds them to MainGrid.
' Update_size then places everything from _ctrlw, _ctrlh and the leg-length factor. rotate turns
' the whole grid and counter-rotates the three labels so their text stays upright. The property
' setters store a value and rerun Update_size, because that is where the label text and the
' geometry are refreshed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Public Class baseBuffer
    Inherits baseRecv

    ''' <summary>
    ''' Multiplier on _ctrlw that gives the width of the grid and of both legs; for example, _ctrlw
    ''' 40 with _length 1.5 gives legs 60 wide.
    ''' </summary>
    Private _length As Double = 1                                   'for oscillator/dbl
    ''' <summary>
    ''' Element 0 is shown on the positive pin label and element 1 on the negative one; Update_size
    ''' indexes both, so the array needs at least two entries.
    ''' </summary>
    Public _plabel() As String = {"23", "11"}
    Private _inp As New Line
    Private _inn As New Line
    Protected pinp As New Ellipse
    Protected pinn As New Ellipse
    Protected lblp As New Label
    Protected lbln As New Label

    Protected Overrides Sub RenderView(cv As Canvas)
        _inp.StrokeThickness = 1
        _inn.StrokeThickness = 1
        pinp.StrokeThickness = 1
        pinn.StrokeThickness = 1
        pinp.Height = 18
        pinn.Height = 18
        pinp.Width = 18
        pinn.Width = 18
        pinp.HorizontalAlignment = Windows.HorizontalAlignment.Center
        pinn.HorizontalAlignment = Windows.HorizontalAlignment.Center
        lblp.HorizontalAlignment = Windows.HorizontalAlignment.Center
        lbln.HorizontalAlignment = Windows.HorizontalAlignment.Center
        lblp.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
        lblp.VerticalContentAlignment = Windows.VerticalAlignment.Center
        lbln.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
        lbln.VerticalContentAlignment = Windows.VerticalAlignment.Center
        lblp.FontSize = 10
        lbln.FontSize = 10
        ' These shapes are added before MyBase.RenderView runs, so any children the base adds
        ' later are drawn above them.
        For Each item As UIElement In New Object() {_inp, _inn, pinp, pinn, lblp, lbln}
            MainGrid.Children.Add(item)
        Next
        MyBase.RenderView(cv)
        ' Set after the base call, so this visibility wins over anything the base assigns while
        ' rendering.
        chan_no.Visibility = Windows.Visibility.Visible
    End Sub
    Protected Overrides Sub rotate()
        Dim rt As New RotateTransform
        ' The grid turns about its own centre; with _ctrlw 40 and _length 1 the centre is (20,
        ' _ctrlh/2).
        Dim cx As Double = _ctrlw * _length / 2
        Dim cy As Double = _ctrlh / 2
        rt.Angle = _angle
        rt.CenterX = cx
        rt.CenterY = cy
        MainGrid.RenderTransform = rt

        Dim rt2 As New RotateTransform
        cx = 10
        cy = 20
        ' Negating the angle cancels the grid's rotation, so the text stays level; the fixed
        ' centres approximate the middle of each label.
        rt2.Angle = -_angle
        rt2.CenterX = cx
        rt2.CenterY = cy
        chan_no.RenderTransform = rt2

        Dim positiveLabelRotation As New RotateTransform
        cx = 10
        cy = 28.9
        positiveLabelRotation.Angle = -_angle
        positiveLabelRotation.CenterX = cx
        positiveLabelRotation.CenterY = cy
        lblp.RenderTransform = positiveLabelRotation

        Dim negativeLabelRotation As New RotateTransform
        cx = 10
        cy = 12
        negativeLabelRotation.Angle = -_angle
        negativeLabelRotation.CenterX = cx
        negativeLabelRotation.CenterY = cy
        lbln.RenderTransform = negativeLabelRotation
    End Sub
    Public Overrides Sub Update_fill()
        MyBase.Update_fill()

        ' Runs after the base fill so it reuses the fgstroke and bgfill just computed.
        _inp.Stroke = fgstroke
        _inn.Stroke = fgstroke
        pinp.Stroke = fgstroke
        pinn.Stroke = fgstroke
        pinp.Fill = bgfill
        pinn.Fill = bgfill
        lblp.Foreground = fgstroke
        lbln.Foreground = fgstroke
        chan_no.Foreground = fgstroke
    End Sub
    Protected Overrides Sub Update_size()
        MyBase.Update_size()
        MainGrid.Height = _ctrlh + 5
        MainGrid.Width = _ctrlw * _length

        ' Puts the positive leg at 20% of the height and the negative leg at 80%; for example,
        ' _ctrlh 30 gives y = 6 and y = 24.
        Dim plug As Double = 0.2
        _inp.X1 = 0
        _inp.X2 = _ctrlw * _length
        _inp.Y1 = plug * _ctrlh
        _inp.Y2 = plug * _ctrlh

        _inn.X1 = 0
        _inn.X2 = _ctrlw * _length
        _inn.Y1 = (1 - plug) * _ctrlh
        _inn.Y2 = (1 - plug) * _ctrlh

        Dim mrg As New Thickness
        ' A centred element whose right margin is minus the full leg length gets a layout slot
        ' stretched to twice that width, so its centre lands on the right end of the legs; the Top
        ' values then move it up or down.
        mrg.Right = -_ctrlw * _length
        mrg.Top = -23
        pinp.SetValue(FrameworkElement.MarginProperty, mrg)
        ' Thickness is a structure, so each SetValue receives its own copy and mrg can be reused
        ' with only Top changed.
        mrg.Top = 13
        pinn.SetValue(FrameworkElement.MarginProperty, mrg)

        mrg.Right = -_ctrlw * _length
        mrg.Top = -23
        lblp.SetValue(FrameworkElement.MarginProperty, mrg)
        mrg.Top = 12
        lbln.SetValue(FrameworkElement.MarginProperty, mrg)

        mrg.Right = 0
        ' Pulls the channel label left by the leg length less 0.55 of _ctrlw; for example, _ctrlw
        ' 40 and _length 1 give a left margin of -18.
        mrg.Left = -1 * ((_ctrlw * _length) - (_ctrlw * 1.1 / 2))
        mrg.Top = -5
        chan_no.SetValue(FrameworkElement.MarginProperty, mrg)

        ' The label text is refreshed on every resize, which is why the property setters call
        ' Update_size.
        lblp.Content = _plabel(0)
        lbln.Content = _plabel(1)
        chan_no.Content = _clabel
    End Sub

    Public Overrides Sub Frequency(_fin As Double, index As UInt16)
        ' Only stores the value and re-runs error_check; nothing is pushed to connected nets here.
        _frequency(index) = _fin
        error_check(0)
    End Sub

    Public Property _leglength As Double                       'for oscillator/dbl
        Get
            Return _length
        End Get
        Set(value As Double)
            ' Abs keeps the widths non-negative, so -2 is stored as 2.
            _length = Math.Abs(value)
            Update_size()
        End Set
    End Property
    Public Overridable Property _pinLabel As String()                       'for oscillator/dbl
        Get
            Return _plabel
        End Get
        Set(ByVal Value As String())
            ' The array is stored as given, so it must still hold at least two entries.
            _plabel = Value
            Update_size()
        End Set
    End Property
    Public Overridable Property _ChannelLabel As String
        Get
            Return _clabel
        End Get
        Set(value As String)
            _clabel = value
            Update_size()
        End Set
    End Property
End Class
