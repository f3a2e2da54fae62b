' Draws a single horizontal bar inside a centred grid on the given canvas. The bar is black when
' powered and in range, red when powered but its frequency falls outside the limits, and gray when
' unpowered. Frequency, PowerState and the limit setters each record their value and recolour the
' bar, with error_check setting the error flag against _fmin and _fmax. The bar can be resized and
' rotated about the grid's centre, and the rotation transform is rebuilt whenever either changes.
' The current frequency appears as the grid's tooltip in MHz.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Interactivity

Public Class baseFec
    Inherits UserControl


    ''basics
    Protected _power As Boolean = True
    ''' <summary>
    ''' Starts at -1, below the default minimum of 0, so a limit set before any frequency arrives
    ''' marks the bar as in error.
    ''' </summary>
    Protected _frequency As Double = -1
    Protected _error As Boolean = False
    Protected _ctrlw As Double = 300

    Private _angle As Double = 0
    ''' <summary>
    ''' Default range of 0 to 500 used by error_check, until the limit setters replace it.
    ''' </summary>
    Private _fmin As Double = 0
    Private _fmax As Double = 500

    Protected MainGrid As New Grid
    Protected _div As New Line 'main controller bar

    Protected _num As New TextBlock
    Protected _den As New TextBlock


    Protected WithEvents _btn_add As New Button
    Protected WithEvents _btn_sub As New Button

    Protected _current As Object

    ''functions
    Protected Overridable Sub RenderView(ByVal cv As Canvas)
        'setup the sizes
        MainGrid.HorizontalAlignment = HorizontalAlignment.Center
        MainGrid.VerticalAlignment = VerticalAlignment.Center
        ' The fixed height of 6 puts the rotation centre 3 units below the grid's top.
        MainGrid.Height = 6

        ''Controller line (mounts inside vertical bar)
        _div.StrokeThickness = 1.0

        ' Colours the bar before it is attached to the grid.
        Update_fill()
        _div.X1 = 0
        _div.X2 = _ctrlw

        MainGrid.Children.Add(_div)

        cv.Children.Add(MainGrid)
        cv.HorizontalAlignment = HorizontalAlignment.Left
        cv.VerticalAlignment = VerticalAlignment.Center

        ' Zero delays make the frequency tooltip appear immediately on hover, including when
        ' moving between elements.
        ToolTipService.SetInitialShowDelay(MainGrid, 0)
        ToolTipService.SetBetweenShowDelay(MainGrid, 0)

        Me.Cursor = Input.Cursors.Arrow
    End Sub

    Public Overridable Sub Update_fill()
        Dim _markerfill As New SolidColorBrush
        If _power Then
            _markerfill = If(_error, Brushes.Red, Brushes.Black)
        Else
            _markerfill = Brushes.Gray
        End If
        _div.Stroke = _markerfill

    End Sub

    Public Overridable Sub PowerState(ByVal _pwr As Object)
        ' Only a changed power state recolours the bar.
        If _pwr <> _power Then
            _power = _pwr
            Update_fill()
        End If
    End Sub

    Public Overridable Sub Frequency(ByVal _fin As Object)
        ' An unchanged frequency skips both the tooltip update and the range check.
        If _fin <> _frequency Then
            _frequency = _fin

            MainGrid.ToolTip = _frequency.ToString + "MHz"

            error_check()
        End If
    End Sub

    Private Sub ErrorState(ByVal _e As Boolean)
        If _e <> _error Then
            _error = _e
        End If
    End Sub

    Protected Sub error_check()
        ' A frequency equal to either limit counts as in range: with limits 0 and 500, a value of
        ' 500 passes and 500.1 is an error.
        If _fmax < _frequency Or _frequency < _fmin Then
            _error = True
        Else
            _error = False
        End If

        Update_fill()
    End Sub

    Private Sub rotate()
        Dim _transform As New RotateTransform

        ' The pivot is the middle of the bar; with the default width of 300 and height of 6 it is
        ' (150, 3).
        Dim cx As Double = _ctrlw / 2
        Dim cy As Double = MainGrid.Height / 2

        _transform.Angle = _angle
        _transform.CenterX = cx
        _transform.CenterY = cy

        ' A new transform replaces the old one, so the angle is absolute rather than added to
        ' earlier rotations.
        MainGrid.RenderTransform = _transform
    End Sub


    Public Property _rotation() As Double
        Get
            Return _angle
        End Get
        Set(ByVal val As Double)
            If val <> _angle Then
                _angle = val
                rotate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changing either limit re-runs the range check at once, so the colour follows the new range
    ''' without waiting for a new frequency.
    ''' </summary>
    Public Property _fminimum() As Double
        Get
            Return _fmin
        End Get
        Set(ByVal val As Double)
            _fmin = val
            error_check()
        End Set
    End Property

    Public Property _fmaximum() As Double
        Get
            Return _fmax
        End Get
        Set(ByVal val As Double)
            _fmax = val
            error_check()
        End Set
    End Property

    Public Property _width() As Double
        Get
            Return _ctrlw
        End Get
        Set(ByVal val As Double)
            ' A new width resizes the bar and re-applies the rotation so its centre follows the
            ' new width.
            If val <> _ctrlw Then
                _ctrlw = val
                _div.X2 = _ctrlw
                rotate()
            End If
        End Set
    End Property

End Class
