' Draws a horizontal signal line (a net) whose color reports its state: gray when powered off, red
' when the frequency set through Frequency falls outside the widened min/max range or is NaN, or
' when the error override is on, and black otherwise. A transparent rounded border laid over the
' line gives a hover area that shows the frequency as a tooltip. A derived control calls
' RenderView once to build the visuals into a canvas. Size changes then stretch the line and the
' hover area, and each state change ends in Update_fill.
Imports System.Windows.Controls, System.Windows.Media, System.Windows

Public Class baseNet
    Inherits UserControl

#Region "Modulators Settings"
    'modulators default settings
    Protected _power As Boolean = True
    ''' <summary>
    ''' Nothing for a Double is 0, which lies inside the default 0 to 500 range.
    ''' </summary>
    Public _frequency As Double = Nothing
    Protected _error As Boolean = False
    Protected _ctrlw As Double = 300
    Protected _angle As Double = 0
    ''' <summary>
    ''' Bounds of the valid frequency range; the _fminimum and _fmaximum setters widen them by
    ''' _ftolerance, while these defaults are used as they stand.
    ''' </summary>
    Private _fmin As Double = 0, _fmax As Double = 500
    ''' <summary>
    ''' Slack added outside each bound, e.g. setting _fminimum to 10 stores 9.9999999.
    ''' </summary>
    Public _ftolerance As Double = 0.0000001
    Protected fgstroke As New SolidColorBrush()
    Public _tooltip As String = ""
    Public _units As String = " " & "MHz"
    Protected _scalar As Double = 1
    Protected _dec_places As UInt16 = 6
#End Region

    'create control canvas, objects and tooltip display
    Protected MainGrid As New Grid
    Protected net As New Shapes.Line

    Protected ttBorder As New Border, ttCanvas As New Canvas
    Protected _height As Double = 6
    ''' <summary>
    ''' Half the height, 3 by default; it is computed once at construction, so later changes to
    ''' _height do not move it.
    ''' </summary>
    Private _cradius = _height / 2
    Sub New()
        'set size defaults
        ttBorder.CornerRadius = New CornerRadius(_cradius)
        ttBorder.Height = _height
        ttBorder.Background = Brushes.Transparent
        'set tooltips layout
        ttCanvas.Children.Add(ttBorder)
        ' Shifting the canvas left by the radius centers the hover border on the line: with a
        ' 100-wide control the border is 106 wide and spans -3 to 103, overhanging each end by 3.
        ttCanvas.RenderTransform = New TranslateTransform(-_cradius, 0)
        MainGrid.Children.Add(ttCanvas)
        'set tooltips defaults
        ToolTipService.SetInitialShowDelay(ttBorder, 0)
        ToolTipService.SetBetweenShowDelay(ttBorder, 0)
        ' The tooltip appears at once and stays up to 60 seconds.
        ToolTipService.SetShowDuration(ttBorder, 60000)
        ToolTipService.SetIsEnabled(ttBorder, True)
    End Sub

#Region "Modulators Methods"
    ''' <summary>
    ''' Builds the visuals into the caller's canvas; it inserts the line and adds MainGrid on every
    ''' call, so it is called once per control.
    ''' </summary>
    Protected Overridable Sub RenderView(cv As Canvas)
        Me.Height = _height
        Me.MinHeight = _height
        MainGrid.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
        MainGrid.VerticalAlignment = System.Windows.VerticalAlignment.Top
        MainGrid.Height = _height
        MainGrid.MinHeight = _height
        'set net properties
        net.StrokeThickness = 1
        net.X1 = 0
        ' The line runs through the vertical middle of the 6-high strip; its right end X2 is set
        ' from the width in OnSizeChanged and _width.
        net.Y1 = _cradius
        net.Y2 = _cradius
        ' Inserted at index 0 so the line sits below the hover canvas and below any children that
        ' derived classes add, which keeps the tooltip area on top.
        MainGrid.Children.Insert(0, net)
        Update_fill()
        cv.Children.Add(MainGrid)
        cv.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        cv.VerticalAlignment = System.Windows.VerticalAlignment.Top
    End Sub
    Public Overridable Sub Update_fill()
        'set brush color
        If _power Then
            If ErrorValue Then
                fgstroke = Brushes.Red
            Else
                fgstroke = Brushes.Black
            End If
        Else
            fgstroke = Brushes.Gray
        End If
        net.Stroke = fgstroke
    End Sub
    Public Overridable Sub PowerState(_pwr As Object)
        ' _pwr is an Object and is converted when compared and stored; there is no repaint when
        ' the state is unchanged.
        If _pwr <> _power Then
            _power = _pwr
            Update_fill()
        End If
    End Sub
    Public Overridable Sub Frequency(_fin As Double)
        _frequency = _fin
        ' The tooltip text is rebuilt on each call, before the range check recolors the line.
        _tooltip = Validator.displaystringunits(_frequency, 0)
        ttBorder.ToolTip = _tooltip
        error_check()
    End Sub
    Private Sub ErrorState(_e As Boolean)
        If _e <> _error Then
            _error = _e
        End If
    End Sub
    Protected Overridable Sub error_check()
        ' A NaN frequency fails both comparisons, so it reaches the IsNaN branch; with _fmax at
        ' 500, 500.1 is an error and 500 is not.
        If (_fmax < _frequency Or _frequency < _fmin) Then
            ' check frequency range
            _error = True
        ElseIf Double.IsNaN(_frequency) Then    'check for invalid numbers
            _error = True
        Else
            _error = False
        End If
        Update_fill()
    End Sub
    Protected Overridable Sub rotate()
        ' Rotates around the control's center so the net turns in place.
        Me.RenderTransform = New RotateTransform(_angle, Me.Width / 2, _height / 2)
    End Sub
    Protected Overridable Sub OnSizeChanged(e As SizeChangedEventArgs)
        ' The border is one height wider than the line, which gives the 3-unit overhang at each
        ' end that the canvas offset centers.
        ttBorder.Width = e.NewSize.Width + _height
        net.X2 = e.NewSize.Width
    End Sub
    Private Sub baseNet_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' Keeps _ctrlw equal to the laid-out width so _width and rotate work from the real size.
        If _ctrlw <> e.NewSize.Width Then
            _ctrlw = e.NewSize.Width
        End If
        OnSizeChanged(e)
    End Sub
    Public Sub ErrorChanged(Enabled As Boolean)
        ErrorOverride = Enabled
        Update_fill()
    End Sub
#End Region

#Region "Modulators Properties"
    Dim _error_override As Boolean = False
    Public Property ErrorOverride As Boolean
        Get
            Return _error_override
        End Get
        Set(value As Boolean)
            _error_override = value
            Update_fill()
        End Set
    End Property
    Public Property ErrorValue As Boolean
        Get
            ' An error shows when either the range check or the override reports one.
            Return _error Or ErrorOverride
        End Get
        Set(value As Boolean)
            ' Setting only stores the computed flag; the color changes at the next Update_fill.
            ErrorState(value)
        End Set
    End Property
    <Obsolete("Use a XAML transform.")> Public Property _rotation As Double
        Get
            Return _angle
        End Get
        Set(value As Double)
            If value <> _angle Then
                _angle = value
                rotate()
            End If
        End Set
    End Property
    Public Property _fminimum As Double
        Get
            Return _fmin
        End Get
        Set(value As Double)
            ' Stored widened by _ftolerance, so the getter returns the widened value, not the
            ' value that was set.
            _fmin = value - _ftolerance
        End Set
    End Property
    Public Property _fmaximum As Double
        Get
            Return _fmax
        End Get
        Set(value As Double)
            ' Setting 500 stores 500.0000001, and that is what the getter returns.
            _fmax = value + _ftolerance
        End Set
    End Property
    <Obsolete("This property is redundant, use the controls Width property to set the length of the net.")> _
    Public Property _width As Double
        Get
            Return _ctrlw
        End Get
        Set(value As Double)
            ' A new length moves the line end and the control width, then the rotation is
            ' reapplied about the new center.
            If value <> _ctrlw Then
                _ctrlw = value
                net.X2 = _ctrlw
                Me.Width = _ctrlw
                rotate()
            End If
        End Set
    End Property
    Private _showTooltipBorder As Boolean
    Public Property ShowToolTipBorder As Boolean
        Get
            Return _showTooltipBorder
        End Get
        Set(value As Boolean)
            If value = _showTooltipBorder Then Return
            _showTooltipBorder = value
            If _showTooltipBorder Then
                ' Makes the otherwise invisible hover area show as a translucent magenta band.
                ttBorder.Background = Brushes.Magenta
                ttBorder.Opacity = 0.3
            Else
                ttBorder.Background = Brushes.Transparent
            End If
        End Set
    End Property
#End Region

End Class
