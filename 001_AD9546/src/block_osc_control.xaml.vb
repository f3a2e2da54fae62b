' Oscillator block that flashes its outline when its frequency drifts while unlocked, and reports
' mouse presses through a delegate. Frequency stores the value and runs the range check. If the
' block is unlocked and the value has moved past the tolerance around the remembered carrier, it
' starts the blink and re-centres the carrier, with a tolerance scaled by _ppmTolerance. A nonzero
' calibration bitfield or CalibrationUpdated stops the flash, and LockedChanged(False) restarts
' it. error_check keeps high and low flags for each output against the frequency limits and
' redraws only when a flag changes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Runtime.Remoting.Messaging
Imports System.Windows.Media.Animation
Imports System.Windows.Media
Imports System.Windows.Input

Partial Public Class block_osc_control
    Inherits baseOsc


    ''' <summary>
    ''' Carries "1" when the mouse is pressed and "0" when it is released or leaves the block.
    ''' </summary>
    Public Delegate Sub UserInput(ByVal divide As String)

    ''' <summary>
    ''' Must be assigned before the user interacts, because Invoke on Nothing throws.
    ''' </summary>
    Public UpdateUserClick As UserInput

    Public _linkeddisplays() As net_display

    ''' <summary>
    ''' bitfield_to_cal reads the first two entries, so this needs at least two names once a
    ''' calibration bitfield changes.
    ''' </summary>
    Public _calbf() As String = New String() {}
    Public _lockedbf() As String = Nothing


    ''' <summary>
    ''' Relative drift window, so a 100 MHz carrier gives 0.00015 × 100e6 = 15 kHz.
    ''' </summary>
    Public _ppmTolerance As Double = 0.00015
    ''' <summary>
    ''' Starts at 0 with _carrier 0, so the first reading that differs from 0 flashes the block when
    ''' unlocked.
    ''' </summary>
    Protected _offsetTolerance As Double = 0
    Protected _carrier As Double = 0

    Protected locked As Boolean = False

    Protected _cal As Boolean = False
    Protected _animation As New Storyboard

    Public Sub New()
        InitializeComponent()
        Me.RenderView(MainCanvas)
        Me.Cursor = Cursors.Hand
        Update_tooltip()
    End Sub

    Protected Overrides Sub Update_tooltip()
        Me.ToolTip = "Click to issue calibration." + vbCr + "Freq range: " + Validator.displaystringunits(_fmin, 0) + " - " + Validator.displaystringunits(_fmaxLimit, 0)

    End Sub

    Public Overrides Sub Frequency(ByVal _fin As Double, ByVal index As UShort)
        _frequency(index) = _fin
        error_check(CShort(index))

        Update_nets_freq()

        ' With a 100 MHz carrier and a 15 kHz window, a reading of 100.02 MHz is 20 kHz away, so
        ' it flashes and re-centres at 100.02 MHz with a window of about 15.003 kHz.
        If locked = False And Math.Abs(_fin - _carrier) > _offsetTolerance Then

            Call set_flash()
            _carrier = _fin
            _offsetTolerance = _carrier * _ppmTolerance


        End If


        ' Failures reaching the display, such as an unset array or a bad index, are swallowed.
        Try
            _linkeddisplays(index).Frequency(_fin)
        Catch ex As Exception

        End Try

    End Sub

    Public Sub set_flash()

        _animation = CType(MainWindow.mw.Resources("blinkAnimation_stroke"), Storyboard)

        Dim colorAnimation As ColorAnimation

        ' The first child of the storyboard must be a ColorAnimation: red on error, blue to light
        ' blue when powered and healthy, gray when unpowered.
        colorAnimation = CType(_animation.Children(0), ColorAnimation)

        If IsPowered Then
            If _error Then

                colorAnimation.From = Colors.Red
                colorAnimation.To = Colors.Red

            Else

                colorAnimation.From = Colors.Blue
                colorAnimation.To = Colors.LightBlue

            End If
        Else

            colorAnimation.From = Colors.Gray
            colorAnimation.To = Colors.Gray

        End If

        ' Leaves the recoloured animation as the only child, repeating forever, and starts it on
        ' both the outline and the sine plot.
        _animation.Children.Clear()
        _animation.Children.Add(colorAnimation)
        _animation.RepeatBehavior = RepeatBehavior.Forever

        block.BeginStoryboard(_animation)
        _sineplot.BeginStoryboard(_animation)

    End Sub

    Public Sub stop_flash()

        ' stop blinking
        _animation = CType(MainWindow.mw.Resources("SolidAnimation_stroke"), Storyboard)

        ' Starting the solid storyboard on the same two elements replaces the blink.
        _animation.RepeatBehavior = Nothing
        block.BeginStoryboard(_animation)
        _sineplot.BeginStoryboard(_animation)
    End Sub

    Public Overrides Sub error_check(Optional ByVal index As Int16 = 0)

        ' Flags are encoded as 2*high + low (0 none, 1 low, 2 high), and the old code is compared
        ' with the new one to decide whether to redraw. For example, with _fmin 10 MHz and
        ' _ftolerance 1 MHz, an input of 8 MHz sets low, giving code 1.
        Dim i%
        ' -1 rechecks every output from 0 to _net_io_lindex and repaints the fill once after the
        ' loop.
        If index = -1 Then
            _error = False

            For i = 0 To _net_io_lindex

                _init_e(i) = 2 * _error_high(i) + _error_low(i)
                _error_low(i) = 0
                _error_high(i) = 0

                If _fmaxLimit + _ftolerance < _frequency(i) Then
                    _error = True
                    _error_high(i) = 1
                ElseIf _frequency(i) < _fmin - _ftolerance Then
                    _error = True
                    _error_low(i) = 1
                End If
                ' An unpowered block carries no range flags.
                If Not IsPowered Then
                    _error_low(i) = 0
                    _error_high(i) = 0
                End If
                ' Cells are redrawn only for outputs whose code changed, and only when _blinks is
                ' set.
                If (_init_e(i) <> 2 * _error_high(i) + _error_low(i)) AndAlso _blinks Then
                    Call Update_cells(CType(i, UShort))
                End If


            Next
            If Not IsPowered Then
                _error = False
            End If

            Call Update_fill()

        Else

            ' Single-output path: the previous code for this index is saved before its flags are
            ' cleared and recomputed.
            _init_e(index) = 2 * _error_high(index) + _error_low(index)

            _error = False
            _error_low(index) = 0
            _error_high(index) = 0

            ' min and max freq
            If _fmaxLimit + _ftolerance < _frequency(index) Then
                _error = True
                _error_high(index) = 1
            ElseIf _frequency(index) < _fmin - _ftolerance Then
                _error = True
                _error_low(index) = 1
            End If


            ' With _pfdflag set, _error reflects any output being out of range. Otherwise only
            ' this index is retested.
            If _pfdflag = True Then
                For i = 0 To _net_io_lindex
                    If _fmaxLimit + _ftolerance < _frequency(i) Or _frequency(i) < _fmin - _ftolerance Then
                        _error = True
                    End If
                Next i
            Else
                If _fmaxLimit + _ftolerance < _frequency(index) Or _frequency(index) < _fmin - _ftolerance Then
                    _error = True

                End If
            End If
            ' When unpowered, the error and every flag are cleared, not only this index.
            If Not IsPowered Then
                _error = False
                For i = 0 To _net_io_lindex
                    _error_low(i) = 0
                    _error_high(i) = 0
                Next i

            End If

            ' The fill is repainted only when this index's code changed, so a change in _error
            ' alone does not redraw.
            If (_init_e(index) <> 2 * _error_high(index) + _error_low(index)) Then
                Call Update_fill()
                If _blinks Then
                    Call Update_cells(CType(index, UShort))
                End If
            End If

        End If


    End Sub


    Protected Overridable Function bitfield_to_cal()
        ' True when either of the first two calibration bitfields is nonzero.
        Dim _bool0 = DevCommWrapper.GetBitfieldValueBuffer(_calbf(0)) <> 0
        Dim _bool1 = DevCommWrapper.GetBitfieldValueBuffer(_calbf(1)) <> 0
        Return _bool0 Or _bool1
    End Function


    Protected Overridable Sub cal_to_bitfield(ByVal calibration As Integer)

    End Sub

    Protected Overrides Sub associateBitfields()

        linkBitfields({_powerbf, _calbf})
    End Sub

    Protected Overrides Sub bitfield_changed_operations(name As String)
        Dim _newcal As Boolean

        MyBase.bitfield_changed_operations(name)

        ' The base handling runs first. Only calibration bitfields are checked, and a zero reading
        ' does not restart the flash.
        If _calbf.Contains(name) Then
            _newcal = bitfield_to_cal()
            If _newcal Then Call stop_flash()

        End If
    End Sub
    Public Sub CalibrationUpdated(ByVal value As UInt16)

        ' A zero value leaves the flash and fill untouched.
        If value <> 0 Then

            Call stop_flash()
            Call Update_fill()

        End If

    End Sub


    ''' <summary>
    ''' Locking does not stop a running flash but blocks new ones in Frequency. Unlocking restarts
    ''' the flash at once.
    ''' </summary>
    Public Sub LockedChanged(ByVal state As Boolean)
        locked = state
        If state = False Then
            Call set_flash()
        End If
    End Sub

    ''' <summary>
    ''' A press on the outline or the sine plot sends "1".
    ''' </summary>
    Protected Overridable Sub _block_click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles _sineplot.MouseLeftButtonDown, block.MouseLeftButtonDown
        UpdateUserClick.Invoke("1")
    End Sub

    Private Sub _block_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        UpdateUserClick.Invoke("0")
    End Sub

    Private Sub _block_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles _sineplot.MouseLeftButtonUp, block.MouseLeftButtonUp
        UpdateUserClick.Invoke("0")
    End Sub


End Class
