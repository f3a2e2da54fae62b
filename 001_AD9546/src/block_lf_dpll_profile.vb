Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Numerics
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Windows.Markup

Partial Public Class block_lf_dpll_profile
    Inherits baseLf

    ''' <summary>
    ''' Bandwidth limits in Hz. The range check uses _bwmaxused, which Update_Max_BW sets to the
    ''' lower of _bwmaximum and the limit derived from the input.
    ''' </summary>
    Protected _bwminimum As Double = 0.0
    Protected _bwmaximum As Double = 1000.0
    Protected _bwmaxused As Double = 1000.0
    ''' <summary>
    ''' The input-derived bandwidth limit is the selected input frequency divided by this factor.
    ''' </summary>
    Protected _oversamplefactor As Double = 20.0
    ''' <summary>
    ''' Register counts per Hz: a raw value of 50,000,000 reads as 50 Hz.
    ''' </summary>
    Protected _lsb2Hzscale As Double = 1000000.0
    Protected _expanded As Boolean = False
    Protected _expand As New Rectangle
    Protected WithEvents lv As New Label
    Protected lbl_title As New Label
    Protected _divVal As Double = 1.0
    Protected _bwVal As Double = 0.0
    Protected _dec As Integer = 2
    Protected _dividerRef As New block_divider_dpll_ad9546

    Public Delegate Sub UserInput(ByVal bandwidth As String)
    Public UpdateUserBandwidth As UserInput

    Public WithEvents divEntry As New TextBox
    Public _dividebfs As String() = New String() {}
    Public _bwbfs As String() = New String() {}
    Public _selectionbf As String() = New String() {}
    Public _sel As Integer = 0
    Public _refbf As String() = New String() {}
    Public _manselbf As String() = New String() {}

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' error_check tests indices 0 and 1, so _frequency needs at least two entries.
        Me._net_io_lindex = 1 'initialize the last index for the wave file - could be > for different block types

        Me.RenderView(Me.MainCanvas)

        'Add some custom properties to the rectangle
        _expand.UseLayoutRounding = True
        _expand.RadiusX = 1 'RadiusX
        _expand.RadiusY = 1 'RadiusY

        'Configuring block and blockVal label
        lbl_title.Content = "DPLL LF BW (Hz)"
        lbl_title.HorizontalAlignment = Windows.HorizontalAlignment.Left
        lbl_title.VerticalAlignment = Windows.VerticalAlignment.Top
        lbl_title.FontSize = 8
        lbl_title.Foreground = Brushes.Blue
        lbl_title.Padding = New Thickness(3, 1, 0, 0)

        lv.Content = "Click to Collapse"
        lv.ToolTip = "Click to Collapse Block"
        lv.Cursor = System.Windows.Input.Cursors.Hand
        lv.HorizontalAlignment = Windows.HorizontalAlignment.Left
        lv.VerticalAlignment = Windows.VerticalAlignment.Bottom
        lv.FontSize = 7
        lv.Padding = New Thickness(3, 0, 0, 2)

        'Add the display value 
        MainGrid.Children.Add(_expand)
        MainGrid.Children.Add(lv)
        MainGrid.Children.Add(lbl_title)

        'Display Box
        divEntry.BorderThickness = New Thickness(0)
        divEntry.FontSize = 14
        divEntry.Background = Brushes.Transparent
        divEntry.HorizontalAlignment = Windows.HorizontalAlignment.Center
        divEntry.VerticalAlignment = Windows.VerticalAlignment.Center
        divEntry.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
        divEntry.VerticalContentAlignment = Windows.VerticalAlignment.Center
        ' Added after _expand, so it renders above the rectangle in the Grid.
        MainGrid.Children.Add(divEntry)

        Me.block.Cursor = System.Windows.Input.Cursors.Hand

    End Sub

    Protected Overrides Sub Update_tooltip()
        ' Bandwidth limits are scaled by Hz_to_MHz before display, while the frequency limits are
        ' shown as stored.
        Me.ToolTip = "Click to enter bandwidth." + vbCr + "BW range: " + Validator.displaystringunits(_bwminimum * Hz_to_MHz, _dec) + " - " + Validator.displaystringunits(_bwmaxused * Hz_to_MHz, _dec) + vbCr + "Freq range: " + Validator.displaystringunits(_fmin, 0) + " - " + Validator.displaystringunits(_fmaxLimit, 0)
    End Sub

    'Set frequency function - this is replaced in the blocks with muxes
    Public Overrides Sub Frequency(ByVal _fin As Double, ByVal index As UShort)

        ' Every index is stored, but only the selected index drives the nets and the bandwidth
        ' limit.
        _frequency(index) = _fin

        Me.error_check()

        ' Update_Max_BW runs error_check again, so the result after a limit change is the one that
        ' counts.
        If index = Me._index Then
            Update_nets_freq()

            'Checking to see if display value is within function generator range
            Update_Max_BW()
        End If

        Update_tooltip()
    End Sub

    ''' <summary>
    ''' For example, if MHz_to_Hz * _frequency(_index) is 5000, the limit becomes 5000 / 20 = 250
    ''' Hz, which is below the default 1000 Hz ceiling.
    ''' </summary>
    Public Overridable Sub Update_Max_BW()
        'Update max bandwidth
        Dim tempval As Double = MHz_to_Hz * _frequency(_index) / _oversamplefactor

        ' A zero frequency would give a zero limit, so the fixed ceiling is used instead.
        If tempval > _bwmaximum Or tempval = 0.0 Then
            _bwmaxused = _bwmaximum
        Else
            _bwmaxused = tempval
        End If

        Update_tooltip()
        ' The range check runs again because a lower limit can push the current bandwidth out of
        ' range.
        Me.error_check()

    End Sub

    ''' <summary>
    ''' Flags an error if any input from 0 through _net_io_lindex lies outside _fmin to _fmaxLimit
    ''' widened by _ftolerance. It also flags one if the bandwidth lies outside _bwminimum to
    ''' _bwmaxused.
    ''' </summary>
    Public Overrides Sub error_check(Optional ByVal index As Short = 0)
        _error = False

        For i As Integer = 0 To Me._net_io_lindex
            If _fmaxLimit < _frequency(i) - _ftolerance Or _frequency(i) < _fmin - _ftolerance Then
                _error = True
            End If
        Next

        If Me._bwminimum > Me._bwVal Or Me._bwmaxused < Me._bwVal Then
            Me._error = True
        End If

        Update_fill()
    End Sub

    Public Overridable Sub entryInput(ByVal val As Double)
        divEntry.Text = Validator.displaystring(val, _dec)
    End Sub

    Public Overrides Sub Update_fill()
        MyBase.Update_fill()

        _expand.Fill = bgfill
        _expand.Stroke = fgstroke

        divEntry.Foreground = fgstroke

        ' This runs after the base fill and after fgstroke is applied, so the focus border
        ' overrides the normal stroke.
        If divEntry.IsKeyboardFocused Then
            _expand.Stroke = Brushes.DeepSkyBlue
        End If

    End Sub

    'Interal function for updating the output dividing values
    Protected Overrides Function Fout() As Double
        ' Output is the selected input times _divVal, for example 10 × 2 = 20.
        Return _frequency(_index) * _divVal
    End Function

    'Routine to update the size of the block when called.
    Protected Overrides Sub Update_size()
        MyBase.Update_size()

        'Add Custom Graphics
        _expand.Width = 1.75 * _ctrlw
        _expand.Height = 1.5 * _ctrlh

        divEntry.Width = 1.75 * _ctrlw
        divEntry.Height = _ctrlh

    End Sub

    'Routine to update the visibility of the divVal when called.
    Protected Overridable Sub Update_Visibility()

        Dim vis As Visibility

        If Me._expanded Then
            vis = Visibility.Visible
        Else
            ' Hidden rather than Collapsed, so the parts keep their layout space while folded.
            vis = Visibility.Hidden
        End If

        _expand.Visibility = vis
        lv.Visibility = vis
        lbl_title.Visibility = vis
        divEntry.Visibility = vis

    End Sub

    Protected Overridable Function extractValue() As Object

        ' Returns the absolute value rounded to one decimal, so "-12.34" gives 12.3. Math.Round on
        ' Decimal rounds halves to even, so 0.25 gives 0.2. Non-numeric or empty text throws
        ' FormatException.
        Return Math.Abs(Math.Round(10 * Convert.ToDecimal(divEntry.Text)) / 10)

    End Function

    Protected Overrides Sub associateBitfields()

        linkBitfields({Me._powerbf, _dividerRef._dividebfs, _bwbfs})
    End Sub

    'Update values based on bitfield change 
    Protected Overrides Sub bitfield_changed_operations(ByVal name As String)
        MyBase.bitfield_changed_operations(name)

        ' A divider change alters the output frequency, so the nets are refreshed before the error
        ' check.
        If _dividebfs.Contains(name) Then
            Me.Update_nets_freq()   'Updating nets that are dependent on the division ratio
            Me.error_check()
        End If

        If _bwbfs.Contains(name) Then
            ' The register value read back replaces whatever text is shown in the box.
            _bwVal = bitfield_to_bw()
            Me.entryInput(_bwVal)
            Me.error_check()
            Update_tooltip()
        End If
    End Sub

    'Routine to be called to update values based on initial bitfield values (sync) - called at the end of dialog
    Public Overrides Sub initializeBFStates(Optional ByVal update As Boolean = False)

        ' The selection is reset and the bandwidth is read from the register before the base class
        ' finishes initialising.
        _sel = 0
        Update_nets_freq()  'Updating nets that are dependent on the division ratio
        _bwVal = bitfield_to_bw()
        entryInput(_bwVal)

        Me.error_check()
        Me.Update_tooltip()

        MyBase.initializeBFStates(update)
    End Sub

    Public Overridable Function bitfield_to_divide() As Object
        Return DivRef.bitfield_to_divide()
    End Function

    Public Overridable Function bitfield_to_bw() As Object
        ' Only the first name in _bwbfs is read. The raw value divided by _lsb2Hzscale gives Hz.
        Return DevCommWrapper.GetBitfieldValueBuffer(_bwbfs(0)) / _lsb2Hzscale 'Hz
    End Function

    Public Overridable Sub bw_to_bitfield(ByVal val As Double)
        ' Hz times _lsb2Hzscale is rounded to an Int32 and written as hex, so 0.5 Hz becomes
        ' 500000, written "7A120". Convert.ToInt32 throws OverflowException above about 2147.48
        ' Hz.
        DevCommWrapper.SetBitfield(_bwbfs(0), Hex(Convert.ToInt32(val * _lsb2Hzscale)))
    End Sub

    Public Property DivRef As block_divider_dpll_ad9546
        Get
            Return Me._dividerRef
        End Get
        Set(ByVal value As block_divider_dpll_ad9546)
            Me._dividerRef = value
        End Set
    End Property

    ''' <summary>
    ''' This is the inverse of _expanded. Setting it also shows or hides the block's parts.
    ''' </summary>
    Public Property _compressed() As Boolean
        Get
            Return Not _expanded
        End Get
        Set(ByVal value As Boolean)
            Me._expanded = Not value

            'Displaying/Hiding elements
            Me.Update_Visibility()
        End Set
    End Property

    Public Property _bwmin As Double
        Get
            Return _bwminimum
        End Get
        Set(ByVal val As Double)
            ' Only the shown value is refreshed here; no range check runs.
            _bwminimum = val

            'Updating data
            entryInput(_bwVal)
        End Set
    End Property

    Public Property _bwmax As Double
        Get
            Return _bwmaximum
        End Get
        Set(ByVal val As Double)
            ' _bwmaxused is capped by this value, so it must be recomputed.
            _bwmaximum = val

            'Updating data
            Update_Max_BW()

            entryInput(_bwVal)
        End Set
    End Property

    ''' <summary>
    ''' Stores the value and rechecks the range; it does not write the register.
    ''' </summary>
    Public Sub BandwidthChanged(ByVal bandwidth As Double)
        _bwVal = bandwidth
        Me.error_check()
        Me.Update_nets_freq()
    End Sub

    Public Sub DivideChanged(ByVal Divide As Double)
        _divVal = Divide

        Me.Update_nets_freq()
        Me.error_check()

    End Sub

    'Routine used to execute a command if the appropriate block is selected with a mouse click.
    Private Sub divVal_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles line_horizontal.MouseLeftButtonDown, block.MouseLeftButtonDown, line_angle.MouseLeftButtonDown

        'Showing the divVal since the block was selected
        _expanded = True
        Update_Visibility()

    End Sub

    Private Sub lv_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lv.MouseLeftButtonDown

        'Hiding the divVal since the user selected the collapse option
        _expanded = False
        Update_Visibility()

    End Sub

    Private Sub divVal_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles divEntry.KeyDown

        If e.Key = Input.Key.Enter Then
            'Return key was hit
            UpdateUserBandwidth(divEntry.Text)

            ' Making the box unfocusable drops keyboard focus and ends the edit. LostFocus turns
            ' focusability back on.
            divEntry.Focusable = False

        End If


    End Sub

    Private Sub divEntry_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles divEntry.LostFocus

        divEntry.Focusable = True 'Making it so the user can click into the box to type a value again

    End Sub

    Private Sub divEntry_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles divEntry.MouseDoubleClick

        divEntry.SelectAll()

    End Sub

    Private Sub divVal_LostKeyboardFocus(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles divEntry.LostKeyboardFocus

        divEntry.Cursor = System.Windows.Input.Cursors.Hand
        ' Refreshes the border so the focus highlight is removed.
        Update_fill()

    End Sub

    Private Sub divVal_GotKeyboardFocus(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles divEntry.GotKeyboardFocus

        divEntry.Cursor = System.Windows.Input.Cursors.IBeam
        ' Refreshes the border so the focus highlight is shown.
        Update_fill()

    End Sub
End Class
