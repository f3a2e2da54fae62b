' Loop filter block for a DPLL. It shows a collapsible entry for bandwidth in Hz, stores that
' value in tenths of a hertz in one of several bandwidth bitfields, and checks it against a
' ceiling derived from the input frequency. The bandwidth bitfield in use is picked by _sel. Under
' manual selection _sel comes from the reference bitfield, otherwise from the selection bitfield,
' so the selection must be read before the bandwidth. The output frequency is the input times the
' divide value read from the linked DivRef divider. Clicking the block expands it, Enter latches
' the entry, and clicking elsewhere or on the bottom label collapses it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Class block_lf_dpll
    Inherits baseLf

    'Characteristics:
    'Bandwidth Range: 
    Protected _bwminimum As Double = 0
    ''' <summary>
    ''' _bwmaximum is the absolute ceiling. _bwmaxused is the ceiling actually enforced, and
    ''' Update_Max_BW lowers it when the input frequency is low.
    ''' </summary>
    Protected _bwmaximum As Double = 1000 'default max
    Protected _bwmaxused As Double = 1000 'Hz
    ''' <summary>
    ''' Divisor applied to the input frequency in Hz to get the frequency-dependent bandwidth
    ''' ceiling.
    ''' </summary>
    Protected _scalingfactor As Double = 40


    'visibility functions
    Protected _expanded As Boolean = False
    Protected _expand As Rectangle = New Rectangle()
    Protected WithEvents lv As Label = New Label
    Protected lbl_title As Label = New Label
    Protected _bwVal As Double = 0
    ''' <summary>
    ''' Decimal places used when showing bandwidth values.
    ''' </summary>
    Protected _dec As Integer = 2
    Public WithEvents divEntry As TextBox = New TextBox

    'bfs
    Public _dividebfs() As String = {}
    Public _bwbfs() As String = {}

    'selection
    Public _selectionbf() As String = {}
    ''' <summary>
    ''' Index into _bwbfs of the bandwidth bitfield in use; bitfield_to_selection sets it.
    ''' </summary>
    Public _sel As Integer = 0

    'mansel
    Public _refbf() As String = {}

    'manual selection bitfield
    Public _manselbf() As String = {}


    ''' <summary>
    ''' Divider whose divide value scales the output frequency; it can be replaced through DivRef.
    ''' </summary>
    Protected _dividerRef As block_divider_dpll_n = New block_divider_dpll_n

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Insert code required on object creation below this point.


        _net_io_lindex = 1
        RenderView(MainCanvas)

        _expand.UseLayoutRounding = True

        _expand.RadiusX = 1
        _expand.RadiusY = 1

        lbl_title.Content = "DPLL LF BW (Hz)"
        lbl_title.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        lbl_title.VerticalAlignment = System.Windows.VerticalAlignment.Top
        lbl_title.FontSize = 8
        lbl_title.Foreground = Brushes.Blue
        lbl_title.Padding = New Thickness(3, 1, 0, 0)


        lv.Content = "Click to Collapse"
        lv.ToolTip = "Click to Collapse Block"
        lv.Cursor = Cursors.Hand
        lv.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        lv.VerticalAlignment = System.Windows.VerticalAlignment.Bottom
        lv.FontSize = 7
        lv.Padding = New Thickness(3, 0, 0, 2)

        MainGrid.Children.Add(_expand)
        MainGrid.Children.Add(lv)
        MainGrid.Children.Add(lbl_title)

        divEntry.BorderThickness = New Thickness(0)
        divEntry.FontSize = 14
        divEntry.Background = Brushes.Transparent
        divEntry.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        divEntry.VerticalAlignment = System.Windows.VerticalAlignment.Center
        divEntry.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center
        divEntry.VerticalContentAlignment = System.Windows.VerticalAlignment.Center

        MainGrid.Children.Add(divEntry)

        block.Cursor = Cursors.Hand

        ' Click-away collapse is enabled only while the block is expanded. The block starts
        ' collapsed, so the provider starts disabled.
        _clickAwayProvider = New ClickAwayProvider(MainGrid)
        _clickAwayProvider.Enabled = Not _compressed

    End Sub

    Protected Overrides Sub Update_tooltip()
        Me.ToolTip = ("Click to enter bandwidth." + (Global.Microsoft.VisualBasic.ChrW(13)) + "BW range: ") + AD9546.Validator.displaystringunits(_bwminimum * Hz_to_MHz, _dec) + " - " + AD9546.Validator.displaystringunits(_bwmaxused * Hz_to_MHz, _dec) + (Global.Microsoft.VisualBasic.ChrW(13)) + "Freq range: " + AD9546.Validator.displaystringunits(_fmin, 0) + " - " + AD9546.Validator.displaystringunits(_fmaxLimit, 0)
    End Sub

    Public Overrides Sub Frequency(_fin As Double, index As UShort)
        _frequency(index) = _fin

        error_check()

        ' Only a change to the active input index updates the output nets and the bandwidth
        ' ceiling; other indexes are only range-checked.
        If index = _index Then
            Update_nets_freq()

            Update_Max_BW()
        End If

        Update_tooltip()
    End Sub

    Public Overridable Sub Update_Max_BW()
        ' Example: if MHz_to_Hz times the active frequency is 20000, bw is 500, and that becomes
        ' the ceiling. A result of 60000 gives 1500, which is above 1000, so the absolute maximum
        ' is used instead. A zero frequency also falls back to the maximum.
        Dim bw As Double = MHz_to_Hz * _frequency(_index) / Me._scalingfactor
        If bw > Me._bwmaximum Or bw = 0 Then
            _bwmaxused = Me._bwmaximum
        Else
            _bwmaxused = bw
        End If

        Update_tooltip()

        ' Rechecks the current bandwidth against the new ceiling.
        error_check()


    End Sub

    Public Overrides Sub error_check(Optional ByVal index As Short = 0)

        _error = False

        ' Checks frequency entries 0 through _net_io_lindex, which the constructor sets to 1. Each
        ' entry may go _ftolerance beyond either end of the range before it counts as an error.
        For i As Integer = 0 To _net_io_lindex

            If (_fmaxLimit < _frequency(i) - _ftolerance) Or (_frequency(i) < _fmin - _ftolerance) Then
                _error = True
            End If
        Next

        ' A bandwidth outside the range from the minimum to _bwmaxused also marks the block in
        ' error.
        If Me._bwminimum > _bwVal Or Me._bwmaxused < _bwVal Then
            _error = True
        End If

        Update_fill()

    End Sub

    Public Overridable Sub entryInput(val As Double)
        divEntry.Text = Validator.displaystring(val, _dec)
    End Sub

    Public Overrides Sub Update_fill()

        MyBase.Update_fill()
        Me._expand.Fill = bgfill
        Me._expand.Stroke = fgstroke
        divEntry.Foreground = fgstroke

        ' A focused entry gets a highlighted border. Both focus handlers call Update_fill, so the
        ' highlight follows focus.
        If divEntry.IsKeyboardFocused Then
            Me._expand.Stroke = Brushes.DeepSkyBlue
        End If

    End Sub

    Protected Overrides Function Fout() As Double
        ' Output frequency is the active input frequency times the divider read through DivRef.
        Return _frequency((_index)) * CDbl(bitfield_to_divide())

    End Function

    Protected Overrides Sub Update_size()

        MyBase.Update_size()

        Me._expand.Width = 1.75 * _ctrlw
        Me._expand.Height = 1.5 * _ctrlh

        Me.divEntry.Width = 1.75 * _ctrlw
        Me.divEntry.Height = Me._ctrlh

    End Sub

    Protected Overridable Sub Update_Visibility()

        Dim s As Visibility

        If _expanded Then
            s = Windows.Visibility.Visible
        Else
            s = Windows.Visibility.Hidden
        End If

        _expand.Visibility = s
        lv.Visibility = s
        lbl_title.Visibility = s
        divEntry.Visibility = s

    End Sub

    Protected Overridable Function extractValue()
        ' Parses the entry, rounds it to one decimal and drops the sign, so -12.34 becomes 12.3.
        ' Unparsable text throws, and the Enter handler catches it.
        Return Math.Abs(Math.Round(10 * Convert.ToDecimal(divEntry.Text)) / 10)
    End Function

    Protected Overrides Sub associateBitfields()

        linkBitfields({_powerbf, _dividebfs, _bwbfs, _selectionbf, _refbf, _manselbf})


    End Sub



    Protected Overrides Sub bitfield_changed_operations(ByVal name As String)

        ' A change to the selection, reference or manual-select bitfields can change _sel. Each
        ' branch therefore reselects before reading the bandwidth field, then refreshes the entry,
        ' error state, fill and nets.
        If _selectionbf.Contains(name) Then
            bitfield_to_selection()
            _bwVal = bitfield_to_bw()
            entryInput(_bwVal)
            error_check()
            Update_fill()
            Update_nets_freq()
        End If

        If _refbf.Contains(name) Then
            bitfield_to_selection()
            _bwVal = bitfield_to_bw()
            entryInput(_bwVal)
            error_check()
            Update_fill()
            Update_nets_freq()
        End If

        If _manselbf.Contains(name) Then
            bitfield_to_selection()
            _bwVal = bitfield_to_bw()
            entryInput(_bwVal)
            error_check()
            Update_fill()
            Update_nets_freq()
        End If

        MyBase.bitfield_changed_operations(name)

        If _dividebfs.Contains(name) Then
            Update_nets_freq()
            error_check()

        End If

        ' A bandwidth write keeps the same selection, so only the value, checks and tooltip are
        ' refreshed.
        If _bwbfs.Contains(name) Then
            _bwVal = bitfield_to_bw()
            entryInput(_bwVal)
            error_check()
            Update_tooltip()
        End If


    End Sub


    'Redefine bitfield state initiation
    Public Overrides Sub initializeBFStates(Optional ByVal update As Boolean = False)
        ' The selection is read first because bitfield_to_bw indexes _bwbfs by _sel.
        _sel = bitfield_to_selection()
        Update_nets_freq()

        _bwVal = bitfield_to_bw()
        entryInput(_bwVal)
        error_check()
        Update_tooltip()

        MyBase.initializeBFStates(update)
    End Sub

    Public Overridable Function bitfield_to_divide()

        Return DivRef.bitfield_to_divide()

    End Function

    Public Overridable Function bitfield_to_bw()
        ' The bitfield holds tenths of a hertz, so a raw value of 125 reads as 12.5.
        Return DevCommWrapper.GetBitfieldValueBuffer(_bwbfs(_sel)) / 10
    End Function

    Public Overridable Sub bw_to_bitfield(ByVal val As Double)
        ' A bandwidth of 12.5 is written as 125, which is hex 7D. Convert.ToInt32 rounds to the
        ' nearest tenth.
        DevCommWrapper.SetBitfield(_bwbfs(_sel), Hex(System.Convert.ToInt32(val * 10)))
    End Sub

    Protected Overridable Function bitfield_to_selection()

        ' Under manual selection the index comes from the reference bitfield; otherwise it comes
        ' from the selection bitfield.
        If bitfield_to_mansel() Then
            _sel = CInt(DevCommWrapper.GetBitfieldValueBuffer(_refbf(0)))
        Else
            _sel = CInt(DevCommWrapper.GetBitfieldValueBuffer(_selectionbf(0)))
        End If
        Return _sel
    End Function

    Protected Function bitfield_to_mansel()

        ' Mode values above 1 count as manual selection; 0 and 1 do not.
        If CUShort(DevCommWrapper.GetBitfieldValueBuffer(_manselbf(0))) > 1 Then
            Return True
        Else
            Return False
        End If

    End Function


    Public Property DivRef As block_divider_dpll_n
        Get
            Return _dividerRef
        End Get
        Set(ByVal value As block_divider_dpll_n)

            _dividerRef = value

        End Set
    End Property

    ''' <summary>
    ''' _compressed is the inverse of _expanded. Setting it also switches click-away on or off and
    ''' shows or hides the expanded panel.
    ''' </summary>
    Public Property _compressed() As Boolean
        Get
            Return Not _expanded
        End Get
        Set(value As Boolean)
            _expanded = Not value
            If (Not _clickAwayProvider Is Nothing) Then
                _clickAwayProvider.Enabled = _expanded
            End If
            Update_Visibility()
        End Set
    End Property

    Public Property _bwmin() As Double
        Get
            Return _bwminimum
        End Get
        Set(value As Double)
            _bwminimum = value
            ' Redisplays the current bandwidth after the minimum changes.
            entryInput(_bwVal)
        End Set
    End Property


    Public Property _bwmax() As Double
        Get
            Return _bwmaximum
        End Get
        Set(value As Double)
            _bwmaximum = value
            ' A new absolute maximum recomputes the frequency-dependent ceiling and rechecks the
            ' bandwidth.
            Update_Max_BW()
            entryInput(_bwVal)
        End Set
    End Property

    'private CLICK
    Private Sub divVal_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles block.MouseLeftButtonDown, line_horizontal.MouseLeftButtonDown, line_angle.MouseLeftButtonDown

        ' Clicking the block or either of its lines expands the entry panel.
        _compressed = False

    End Sub

    Private Sub lv_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles lv.MouseLeftButtonDown

        ' The bottom label hides the panel by setting _expanded directly.
        _expanded = False
        Update_Visibility()


    End Sub

    'Freq entry

    Private Sub divVal_KeyDown(sender As Object, e As KeyEventArgs) Handles divEntry.KeyDown

        If (e.Key = Key.Enter) Then

            ' If parsing fails, val keeps the current bandwidth, so the same value is written
            ' back.
            Dim val As Double = _bwVal

            Try
                val = extractValue()

            Catch ex1 As FormatException

            Catch ex As NullReferenceException

            Catch ex3 As IndexOutOfRangeException

            Catch ex4 As OverflowException

            End Try

            ' If the value overflows the conversion, nothing is written.
            Try
                bw_to_bitfield(val)
            Catch ex5 As OverflowException
            End Try

            ' Makes the entry non-focusable after latching. LostFocus makes it focusable again and
            ' redisplays the value read back from the bitfield.
            divEntry.Focusable = False

        End If

    End Sub

    Private Sub divEntry_LostFocus(sender As Object, e As RoutedEventArgs) Handles divEntry.LostFocus

        divEntry.Focusable = True
        entryInput(bitfield_to_bw())

    End Sub

    Private Sub divEntry_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles divEntry.MouseDoubleClick
        divEntry.SelectAll()
    End Sub

    Private Sub divVal_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles divEntry.LostKeyboardFocus

        divEntry.Cursor = Cursors.Hand
        Update_fill()

    End Sub

    Private Sub divVal_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles divEntry.GotKeyboardFocus

        divEntry.Cursor = Cursors.IBeam
        Update_fill()

    End Sub

    'close this dropdown if clicked somewhere else
    Private WithEvents _clickAwayProvider As ClickAwayProvider

    Private Sub _clickAwayProvider_ClickAway(sender As Object, e As EventArgs) Handles _clickAwayProvider.ClickAway

        ' A click outside an expanded block collapses it.
        If Not _compressed Then
            _compressed = True
        End If

    End Sub


End Class
