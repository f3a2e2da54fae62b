' Drives a four-input reference selector whose active input index comes from one of two bitfields.
' When the "Manual Ref Select" checkbox is off, the selection bitfield supplies the index. When it
' is on, the reference bitfield supplies it and clicks cycle through the inputs. The manual-select
' bitfield sets the checkbox. Checking the box saves the DPLL loop-mode bitfield and forces it to
' 2, and unchecking restores it. error_check flags each input whose frequency lies outside the
' allowed range, and repaints only when a flag actually changes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes

''' <summary>
''' Interaction logic for block_mux_refin.xaml
''' </summary>
Partial Public Class block_mux_refin
    Inherits baseMux

    ''' <summary>
    ''' One wiper line per input; mouse clicks on any of them go to _base_click.
    ''' </summary>
    Protected WithEvents _line0 As New Line
    Protected WithEvents _line1 As New Line
    Protected WithEvents _line2 As New Line
    Protected WithEvents _line3 As New Line
    Protected WithEvents _mansel As New CheckBox
    ''' <summary>
    ''' Bitfield name groups; only the first entry of each is read or written.
    ''' </summary>
    Public _refbf() As String = ({})
    Public _manselbf() As String = ({})

    ''' <summary>
    ''' Holds the loop mode captured when the checkbox is checked, so the uncheck handler can
    ''' restore it.
    ''' </summary>
    Private _savedLoopMode As UShort = 0
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' This is the last input index, so every loop below runs over inputs 0 to 3.
        _net_io_lindex = 3

        _mansel.HorizontalAlignment = HorizontalAlignment.Right
        _mansel.VerticalAlignment = VerticalAlignment.Top
        _mansel.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
        _mansel.VerticalContentAlignment = Windows.VerticalAlignment.Top
        _mansel.Content = " Manual Ref" & Chr(13) & Chr(10) & "   Select"
        _mansel.FontSize = 9
        _mansel.Padding = New Thickness(0)
        _mansel.IsThreeState = False

        ' Add any initialization after the InitializeComponent() call.
        _wipers = {_line0, _line1, _line2, _line3}

        RenderView(MainCanvas)

        MainGrid.Children.Add(_mansel)
        ' Arrow cursors are used because the checkbox starts unchecked, and clicks change nothing
        ' until it is checked.
        For i As Integer = 0 To _net_io_lindex
            _wipers(i).Cursor = Cursors.Arrow
        Next
        block.Cursor = Cursors.Arrow
        drawMux()
        Update_fill()

    End Sub
    Protected Overrides Sub Update_tooltip()

        If _mansel.IsChecked Then
            Me.ToolTip = "Click to change selection." & Chr(13) & "Freq range: " + Validator.displaystringunits(_fmin, 0) + " - " + Validator.displaystringunits(_fmaxLimit, 0)
        Else
            Me.ToolTip = "Check 'Manual Ref Select' to enable user interface" & Chr(13) & "Freq range: " + Validator.displaystringunits(_fmin, 0) + " - " + Validator.displaystringunits(_fmaxLimit, 0)
        End If


    End Sub
    ''' <summary>
    ''' An index of -1 checks all inputs; any other value checks only that input. Each input's state
    ''' is coded as 2*high + low (0 ok, 1 low, 2 high), and the code is compared before and after to
    ''' decide whether to repaint. For example, with _fmin 10 MHz and a 1 kHz tolerance, 9.998 MHz
    ''' is below 9.999 MHz, so it gets code 1.
    ''' </summary>
    Public Overrides Sub error_check(Optional index As Int16 = 0)
        If index = -1 Then


            ' In this branch _error ends up true if any powered input is out of range.
            _error = False

            For i = 0 To _net_io_lindex
                'error check
                _init_e(i) = 2 * _error_high(i) + _error_low(i)
                _error_low(i) = 0
                _error_high(i) = 0
                ' and freq check

                If _fmaxLimit + _ftolerance < _frequency(i) Then
                    _error = True
                    _error_high(i) = 1
                ElseIf _frequency(i) < _fmin - _ftolerance Then
                    _error = True
                    _error_low(i) = 1
                End If

                If Not IsPowered Then
                    _error_low(i) = 0
                    _error_high(i) = 0
                End If

                'update values
                If _init_e(i) <> 2 * _error_high(i) + _error_low(i) Then
                    If _blinks Then
                        Update_cells(i)
                    End If

                End If
            Next

            If Not IsPowered Then
                _error = False
            End If

            Update_fill()
        Else
            _init_e(index) = 2 * _error_high(index) + _error_low(index)
            ' In this branch _error reflects only the checked index. Losing power clears the flags
            ' of every input, and the fill is repainted only when the checked index is the
            ' selected one.
            _error = False

            _error_low(index) = 0
            _error_high(index) = 0

            If _fmaxLimit + _ftolerance < _frequency(index) Then
                _error = True
                _error_high(index) = 1
            ElseIf _frequency(index) < _fmin - _ftolerance Then
                _error = True
                _error_low(index) = 1
            End If

            If Not IsPowered Then
                _error = False
                For i = 0 To _net_io_lindex
                    _error_low(i) = 0
                    _error_high(i) = 0
                Next
            End If

            'update values
            If _init_e(index) <> 2 * _error_high(index) + _error_low(index) Then
                If _index = index Then
                    Update_fill()
                    If _blinks Then
                        Update_cells(index)
                    End If
                End If

            End If

        End If

    End Sub
    Protected Overrides Sub Update_size()
        drawMux()
        ' Shifts the checkbox left by the control width and 25 units up, so it sits beside the
        ' block.
        _mansel.Margin = New Thickness(-_ctrlw, -25, _ctrlw, 25)
    End Sub
#Region " bitfields "
    Private Sub ref_to_bitfield()

        'parse value for bitfield value

        DevCommWrapper.SetBitfield(_refbf(0), Hex(Convert.ToInt16(_index)))
    End Sub
    Private Sub bitfield_to_ref()
        'bitfield value to cursor value
        If _mansel.IsChecked Then
            _index = DevCommWrapper.GetBitfieldValueBuffer(_refbf(0))
        End If

    End Sub
    Protected Overrides Function bitfield_to_selection()
        Return CDbl(DevCommWrapper.GetBitfieldValueBuffer(_selectionbf(0)))
    End Function
    Protected Overrides Sub selection_to_bitfield(ByVal selection As Integer)
        'parse value for bitfield value
        '0, 1
        'bits 21, 22, 23, 24
        'hex is equivalent to binary number with 0 as LSB in bitfield
        DevCommWrapper.SetBitfield(_selectionbf(0), Hex(selection))
    End Sub
    Protected Sub bitfield_to_mansel()
        ' Only values above 1 check the box; 0 and 1 both leave it unchecked. Changing IsChecked
        ' raises the Checked or Unchecked handler, which also writes the loop-mode bitfield.
        If CUShort(DevCommWrapper.GetBitfieldValueBuffer(_manselbf(0))) > 1 Then
            _mansel.IsChecked = True
        Else
            _mansel.IsChecked = False

        End If
    End Sub
    Public Overrides Sub initializeBFStates(Optional update As Boolean = False)
        ' The checkbox state is read first because it decides whether the reference bitfield or
        ' the selection bitfield supplies _index.
        bitfield_to_mansel()
        If _mansel.IsChecked Then
            bitfield_to_ref()
        Else
            _index = bitfield_to_selection()
        End If

        error_check(_index) 'check error status for all frequency values
        'force update of mux output and bitfields 
        Update_fill()

        MyBase.initializeBFStates(update)

    End Sub
    Protected Overrides Sub associateBitfields()
        ' All four groups must be linked, or changes to them never reach
        ' bitfield_changed_operations.
        linkBitfields({_powerbf, _selectionbf, _refbf, _manselbf})
    End Sub
    Protected Overrides Sub bitfield_changed_operations(name As String)
        MyBase.bitfield_changed_operations(name)
        'scan selection to update frequency
        If _selectionbf.Contains(name) Then
            ' The selection bitfield is ignored while manual select is on. Likewise, the reference
            ' bitfield below is ignored while it is off, apart from the error check.
            If Not _mansel.IsChecked Then
                _index = bitfield_to_selection()
                error_check(_index)
                Update_fill()
                Update_nets_freq()
            End If
        End If

        'look at reference bitfield if scanned
        If _refbf.Contains(name) Then
            If _mansel.IsChecked Then
                bitfield_to_ref()
                error_check(_index)
                Update_fill()
                Update_nets_freq()
            End If

            error_check(_index)
        End If

        'if mansel is changed, update outputs and this controls states
        If _manselbf.Contains(name) Then
            ' The checkbox is refreshed before reading the reference, so bitfield_to_ref only
            ' takes a new index if manual select is now on.
            bitfield_to_mansel()

            bitfield_to_ref()
            error_check(_index)
            Update_fill()
            Update_nets_freq()
            Update_tooltip()

        End If

    End Sub

#End Region
#Region " interaction "
    'over ride the click mux as whole frequency controls the mux daddy stream
    Protected Overrides Sub _mux_click()
        If _mansel.IsChecked = True Then
            ' Cycles the inputs 0→1→2→3→0 and writes the new choice to the reference bitfield.
            _index = (_index + 1) Mod (_net_io_lindex + 1)
            ref_to_bitfield()
            ' With no hardware connected, the selection bitfield is also set to the same index.
            If Not DevCommWrapper.GetComponentManager.PeripheralManagerViewModel.IsSelectedHardwareConnected Then
                selection_to_bitfield(_index)
            End If

        End If

    End Sub
    Protected Overrides Sub _base_click(sender As Object, e As System.Windows.RoutedEventArgs) Handles _line0.MouseLeftButtonDown, _line1.MouseLeftButtonDown, _line2.MouseLeftButtonDown, _line3.MouseLeftButtonDown
        MyBase._base_click(sender, e)

    End Sub
    Private Sub _mansel_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles _mansel.Checked
        ' The loop-mode bitfield name is built from the main window's _index. Its current value is
        ' saved before it is overwritten with 2.
        _savedLoopMode = DevCommWrapper.GetBitfieldValueBuffer("dpll" + CStr(MainWindow.mw._index) + "_loop_mode")
        DevCommWrapper.SetBitfield("dpll" + CStr(MainWindow.mw._index) + "_loop_mode", Hex(2))
        For i As Integer = 0 To _net_io_lindex
            _wipers(i).Cursor = Cursors.Hand
        Next
        block.Cursor = Cursors.Hand

        error_check(_index) 'check error status for all frequency values
        'force update of mux output and bitfields 
        Update_fill()
        Update_nets_freq()

    End Sub

    Private Sub _mansel_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles _mansel.Unchecked
        'revert to the "saved bitfield" or current bitfield value
        If _savedLoopMode > 1 Then
            DevCommWrapper.SetBitfield("dpll" + CStr(MainWindow.mw._index) + "_loop_mode", Hex(0))
        Else
            DevCommWrapper.SetBitfield("dpll" + CStr(MainWindow.mw._index) + "_loop_mode", Hex(Convert.ToInt16(_savedLoopMode)))
        End If

        ' Once manual select ends, the selection bitfield again supplies the active input.
        _index = bitfield_to_selection()
        For i As Integer = 0 To _net_io_lindex

            _wipers(i).Cursor = Cursors.Arrow
        Next
        block.Cursor = Cursors.Arrow

        error_check(_index) 'check error status for all frequency values
        'force update of mux output and bitfields 
        Update_fill()
        Update_nets_freq()

    End Sub

#End Region
End Class
