' Draws divider blocks on a WPF canvas and keeps each block's divide ratio in step with device
' register bitfields read and written through DevCommWrapper. baseDivider shows the ratio in an
' editable box and computes its output as input frequency over the ratio. baseDividerFrac turns
' that box into a read-only summary that expands into a panel of three entry boxes, and stores the
' ratio split across several bitfields. When a divide bitfield changes,
' bitfield_changed_operations reads the ratio back through bitfield_to_divide, shows it with
' entryInput and refreshes the downstream frequencies. Pressing Enter only hands the raw text to
' the UpdateUserDivide delegate, and DivideChanged is the entry point that sets the model value.
' baseExpanderItem only supplies color hooks for subclasses to override.
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' Single-ratio divider whose output frequency is the input frequency divided by _divVal.
''' </summary>
Public Class baseDivider : Inherits baseDoubler

    ''' <summary>
    ''' Allowed divide range, shown in the tooltip; the setters of _divmin and _divmax re-run
    ''' error_check(0) whenever either bound changes.
    ''' </summary>
    Protected _divminimum As Double = 1
    Protected _divmaximum As Double = 256
    ''' <summary>
    ''' When True, the register holds the ratio minus _sclr, so bitfield_to_divide adds _sclr back
    ''' and divide_to_bitfield subtracts it.
    ''' </summary>
    Protected _divoffset As Boolean = False
    Protected _sclr As Double = 1
    ''' <summary>
    ''' Register bitfield names for the ratio; baseDivider uses only index 0, while baseDividerFrac
    ''' uses indexes 0 to 2.
    ''' </summary>
    Public _dividebfs As String() = New String() {}

    ''' <summary>
    ''' Initialization subroutine.  Overrides baseLevel class
    ''' </summary>
    Protected Overrides Sub RenderView(ByVal cv As System.Windows.Controls.Canvas)
        ' Assigned before MyBase.RenderView runs, so base rendering already sees the slash prefix
        ' and the default ratio of 256.
        _symbol = "/"c
        _divVal = 256
        MyBase.RenderView(cv)
        ' Unlike the base block, the divide box takes typed input, and the hand cursor marks it as
        ' clickable until it gains keyboard focus.
        divEntry.IsReadOnly = False
        divEntry.Focusable = True
        divEntry.Cursor = Cursors.Hand
    End Sub


    Protected Overrides Sub Update_tooltip()
        ' Chr(13) breaks the tooltip into lines; the frequency bounds are formatted with units by
        ' Validator.displaystringunits.
        Me.ToolTip = ("Click to interface." & Chr(13) & "Press Enter to latch divide value." & Chr(13) & "Div range: " & _divminimum.ToString & "-" & _divmaximum.ToString & Chr(13) & "Freq range: ") + Validator.displaystringunits(_fmin, 0) + " - " + Validator.displaystringunits(_fmaxLimit, 0)
    End Sub


    Protected Overrides Function Fout() As Double
        ' Example: with 1e9 at the current index and _divVal 256, the output is 3906250.
        Return (_frequency(_index) / _divVal)
    End Function

    
    Public delegate Sub UserInput(divide As String)
    ''' <summary>
    ''' Receives the raw box text, symbol included, when Enter is pressed; the box itself does not
    ''' parse it or change _divVal.
    ''' </summary>
    Public UpdateUserDivide As UserInput


    Public Overridable Sub entryInput(ByVal val As Double)
        ' Downstream frequencies are recomputed only when the value really changes, but the box
        ' text is rewritten in both cases, so a stale entry is always replaced.
        If val <> _divVal Then
            _divVal = val
            Update_nets_freq()
        End If
        ' With the slash symbol set, a value of 12 shows as "/12"; FormatNumber with 0 digits
        ' drops any fraction.
        If _symbol <> Nothing Then
            divEntry.Text = _symbol & FormatNumber(_divVal, 0)
        Else
            divEntry.Text = FormatNumber(_divVal, 0)
        End If
    End Sub

    Protected Overridable Function extractValue()
        ' Trim removes the symbol from both ends before parsing. Example: "/12.6" gives 13.
        ' Math.Round on a Decimal rounds halves to even, so "/12.5" gives 12. Abs turns "-8" into
        ' 8.
        Return Math.Abs(Math.Round(Convert.ToDecimal(divEntry.Text.Trim(_symbol))))
    End Function

    Protected Overrides Sub associateBitfields()
        ' Links the power bitfield and every divide bitfield, so a change to any of them reaches
        ' bitfield_changed_operations.
        linkBitfields({_powerbf, _dividebfs})
    End Sub

    ''' <summary>
    ''' Overrides handler for when a bitfield is changed so the view displays the correct information.
    ''' </summary>
    ''' <remarks>The name that is used is that in the Registers document. To alias the bitfield list _bfalias</remarks>
    Protected Overrides Sub bitfield_changed_operations(name As String)
        'Checks to call the base bitfield change operations first
        MyBase.bitfield_changed_operations(name)
        ' Only divide bitfields reach this branch. It reloads the ratio from the register, then
        ' checks range and refreshes frequencies, even when entryInput saw no change.
        If _dividebfs.Contains(name) Then
            entryInput(bitfield_to_divide)
            error_check(0)
            Update_nets_freq()
        End If
    End Sub

    ''' <summary>
    ''' States what you want initialized for the object.  I.E. "Refresh"
    ''' </summary>
    Public Overrides Sub initializeBFStates(Optional update As Boolean=False)
        ' Loads the displayed ratio from the register before the base class runs its own
        ' initialization.
        entryInput(bitfield_to_divide)
        MyBase.initializeBFStates(update)
    End Sub

    Public Overridable Function bitfield_to_divide()

        ' Example: with _divoffset on and _sclr 1, a register value of 255 reads back as a ratio
        ' of 256.
        Dim div As Double = DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(0))
        If _divoffset Then
            Return (div + _sclr)
        Else
            Return div
        End If

    End Function

    Public Overridable Sub divide_to_bitfield(ByVal val As Double)
        If _divoffset Then
            ' Inverse of bitfield_to_divide: with the offset on and _sclr 1, a ratio of 256 is
            ' written as Hex(255), which is "FF".
            DevCommWrapper.SetBitfield(_dividebfs(0), Hex(val - _sclr))
        Else
            DevCommWrapper.SetBitfield(_dividebfs(0), Hex(val))
        End If
    End Sub

    Public Property _divmin() As Double
        Get
            Return _divminimum
        End Get
        Set(ByVal value As Double)
            _divminimum = value
            error_check(0)
            Update_tooltip()
        End Set
    End Property

    Public Property _divmax() As Double
        Get
            Return _divmaximum
        End Get
        Set(ByVal value As Double)
            _divmaximum = value
            error_check(0)
            Update_tooltip()
        End Set
    End Property

    Public Property _divideoffset As Boolean
        Get
            Return _divoffset
        End Get
        Set(value As Boolean)
            ' Changing the offset or the scaler neither re-reads the register nor refreshes the
            ' display; the next bitfield read applies it.
            _divoffset = value
        End Set
    End Property

    Public Property _dividesclr As Double
        Get
            Return _sclr
        End Get
        Set(value As Double)
            _sclr = value
        End Set
    End Property

    ''' <summary>
    ''' Subroutine that sets the model class value to the input.  This is used for GIU syncronization.
    ''' </summary>
    Public Sub DivideChanged(ByVal Divide As Double)
        ' Sets the model value directly without rewriting divEntry's text, then re-checks range,
        ' recolors and propagates the new output frequency.
        _divVal = Divide
        error_check(0)
        Update_fill()
        Update_nets_freq()
    End Sub


    Protected Overridable Sub divVal_KeyDown(sender As Object, e As KeyEventArgs) Handles divEntry.KeyDown
        If e.Key = Key.Enter Then
            ' The delegate's owner decides whether and how the text becomes a new ratio.
            UpdateUserDivide.Invoke(divEntry.Text())
            ' Turning Focusable off here pairs with divEntry_LostFocus, which turns it back on so
            ' the box can take focus again on a later click.
            divEntry.Focusable = False
        End If
    End Sub


    Protected Overridable Sub divEntry_LostFocus(sender As Object, e As RoutedEventArgs) Handles divEntry.LostFocus
        divEntry.Focusable = True
    End Sub

    Private Sub divEntry_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles divEntry.MouseDoubleClick
        divEntry.SelectAll()
    End Sub

    Protected Overridable Sub divVal_LostKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles divEntry.LostKeyboardFocus
        ' The hand cursor returns when editing ends; Update_fill refreshes the colors for the new
        ' focus state.
        divEntry.Cursor = Cursors.Hand
        Update_fill()
    End Sub

    Protected Overridable Sub divVal_GotKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles divEntry.GotKeyboardFocus
        divEntry.Cursor = Cursors.IBeam
        Update_fill()
    End Sub

End Class


''' <summary>
''' base divider class that expands a bit and contains 3 fields for the difference divider values
''' </summary>
Public Class baseDividerFrac : Inherits baseDivider

    ''' <summary>
    ''' True while the three-box panel is visible; Update_Visibility reads it, and the _compressed
    ''' property exposes its inverse.
    ''' </summary>
    Protected _expanded As Boolean = False
    ''' <summary>
    ''' Backing values for the n, f and m boxes; only _nval is updated by the handlers shown here.
    ''' </summary>
    Protected _nval As Double = 1, _fval As Double = 0, _mval As Double = 1

    ''' <summary>
    ''' Panel background, sized in Update_size to twice the block's width and height.
    ''' </summary>
    Protected _expand As New Rectangle

    Protected WithEvents nEntry As New TextBox, fEntry As New TextBox, mEntry As New TextBox
    Protected WithEvents lv As New Label

    Protected line_div As New Line, lbl_plus As New Label, lbl_title As New Label
    Protected lbl_n As New Label, lbl_f As New Label, lbl_m As New Label

    Protected Overrides Sub RenderView(ByVal cv As System.Windows.Controls.Canvas)
        MyBase.RenderView(cv)
        ' The summary box becomes a read-only, non-focusable click target that opens the panel,
        ' handled in divVal_MouseLeftButtonDown.
        divEntry.IsReadOnly = True
        divEntry.Focusable = False
        divEntry.ToolTip = "Click to Expand"
        Dim entryHeight As Double = 22

        nEntry.BorderThickness = New Thickness(0, 0, 0, 0)
        nEntry.FontSize = 14
        nEntry.Height = entryHeight
        nEntry.Background = Brushes.Transparent
        nEntry.BorderBrush = Brushes.DeepSkyBlue
        nEntry.HorizontalAlignment = Windows.HorizontalAlignment.Center
        nEntry.VerticalAlignment = Windows.VerticalAlignment.Center
        nEntry.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
        nEntry.VerticalContentAlignment = Windows.VerticalAlignment.Center
        ' All three boxes start out showing the summary ratio with its symbol.
        nEntry.Text = _symbol & _divVal.ToString
        nEntry.Cursor = Cursors.Hand
        nEntry.Padding = New Thickness(0, 0, 0, 0)


        fEntry.BorderThickness = New Thickness(0, 0, 0, 0)
        fEntry.FontSize = 14
        fEntry.Height = entryHeight
        fEntry.Background = Brushes.Transparent
        fEntry.BorderBrush = Brushes.DeepSkyBlue
        fEntry.HorizontalAlignment = Windows.HorizontalAlignment.Center
        fEntry.VerticalAlignment = Windows.VerticalAlignment.Center
        fEntry.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
        fEntry.VerticalContentAlignment = Windows.VerticalAlignment.Center
        fEntry.Text = _symbol & _divVal.ToString
        fEntry.Cursor = Cursors.Hand


        mEntry.BorderThickness = New Thickness(0, 0, 0, 0)
        mEntry.FontSize = 14
        mEntry.Height = entryHeight
        mEntry.Background = Brushes.Transparent
        mEntry.BorderBrush = Brushes.DeepSkyBlue
        mEntry.HorizontalAlignment = Windows.HorizontalAlignment.Center
        mEntry.VerticalAlignment = Windows.VerticalAlignment.Center
        mEntry.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
        ' mEntry alone aligns its text to the top, because Update_size places it in the lower half
        ' of the panel.
        mEntry.VerticalContentAlignment = Windows.VerticalAlignment.Top
        mEntry.Text = _symbol & _divVal.ToString
        mEntry.Cursor = Cursors.Hand


        line_div.StrokeThickness = 1
        line_div.HorizontalAlignment = Windows.HorizontalAlignment.Center
        line_div.VerticalAlignment = Windows.VerticalAlignment.Center

        lv.Content = "Click to Collapse"
        lv.Cursor = Cursors.Hand
        lv.HorizontalAlignment = Windows.HorizontalAlignment.Left
        lv.VerticalAlignment = Windows.VerticalAlignment.Bottom
        lv.FontSize = 7
        lv.Padding = New Thickness(3, 0, 0, 2)

        lbl_plus.Content = "+"
        lbl_plus.HorizontalAlignment = Windows.HorizontalAlignment.Center
        lbl_plus.VerticalAlignment = Windows.VerticalAlignment.Center

        lbl_title.HorizontalAlignment = Windows.HorizontalAlignment.Left
        lbl_title.VerticalAlignment = Windows.VerticalAlignment.Top
        lbl_title.FontSize = 7
        lbl_title.Foreground = System.Windows.Media.Brushes.Blue
        lbl_title.Padding = New Thickness(3, 1, 0, 0)

        lbl_n.HorizontalAlignment = Windows.HorizontalAlignment.Center
        lbl_n.VerticalAlignment = Windows.VerticalAlignment.Center
        lbl_n.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
        lbl_n.FontSize = 7

        lbl_f.HorizontalAlignment = Windows.HorizontalAlignment.Center
        lbl_f.VerticalAlignment = Windows.VerticalAlignment.Center
        lbl_f.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
        lbl_f.FontSize = 7

        lbl_m.HorizontalAlignment = Windows.HorizontalAlignment.Center
        lbl_m.VerticalAlignment = Windows.VerticalAlignment.Center
        lbl_m.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
        lbl_m.FontSize = 7

        ' Children added later are drawn above earlier ones, so _expand goes first to sit behind
        ' the boxes and labels.
        MainGrid.Children.Add(_expand)
        MainGrid.Children.Add(nEntry)
        MainGrid.Children.Add(fEntry)
        MainGrid.Children.Add(mEntry)
        MainGrid.Children.Add(lv)
        MainGrid.Children.Add(line_div)
        MainGrid.Children.Add(lbl_plus)
        MainGrid.Children.Add(lbl_title)
    End Sub

    ''' <summary>
    ''' Same logic as the single-value entryInput, but for any box and its backing field passed
    ''' ByRef, so the caller's field is updated in place.
    ''' </summary>
    Protected Overloads Sub entryInput(ByVal val As Double, ByRef sender As TextBox, ByRef _valref As Double, _sym As String)
        If val <> _valref Then
            _valref = val
            Update_nets_freq()
        End If
        ' The prefix comes from _sym instead of _symbol; the handlers shown here pass "", so n
        ' values show without a slash.
        sender.Text = _sym & FormatNumber(_valref, 0)
    End Sub

    ''' <summary>
    ''' Updates the fill color held by this baseLevel based on the baseLevel's _prvstate (corresponding to the
    ''' currently passed error state of this object
    ''' </summary>
    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        ' Gives the panel and its boxes the same fill and stroke colors as the block, so error
        ' coloring covers them too.
        _expand.Fill = bgfill
        _expand.Stroke = fgstroke
        nEntry.Foreground = fgstroke
        nEntry.Foreground = fgstroke
        fEntry.Foreground = fgstroke
        mEntry.Foreground = fgstroke
        line_div.Stroke = fgstroke
        lv.Foreground = fgstroke
        lbl_plus.Foreground = fgstroke
    End Sub


    Protected Overrides Sub Update_size()
        MyBase.Update_size()

        ' Example: with _ctrlw 60 and _ctrlh 30, the panel is 120 by 60 and each box is 56 wide.
        _expand.Width = 2 * _ctrlw : _expand.Height = 2 * _ctrlh

        nEntry.Width = _ctrlw - 4
        ' The large right margin keeps nEntry in the left half, beside the fraction.
        nEntry.Margin = New Thickness(1, 0, _ctrlw + 3, 0)
        fEntry.Width = _ctrlw - 4
        ' fEntry and mEntry share the right half, fEntry nudged toward the top and mEntry toward
        ' the bottom, with line_div between them as a fraction bar.
        fEntry.Margin = New Thickness(_ctrlw + 3, 0 + 7, 1, 0 + _ctrlh - 7)

        mEntry.Width = _ctrlw - 4
        mEntry.Margin = New Thickness(_ctrlw + 3, 0 + _ctrlh - 5, 1, 5)

        ' The bar starts at x = _ctrlw and runs half a block width.
        line_div.X2 = _ctrlw / 2
        line_div.Margin = New Thickness(_ctrlw, 2, 0, 0)
    End Sub

    Public Overrides Function bitfield_to_divide()

        ' Comparing the Double with Nothing means comparing with 0, so any nonzero value in
        ' bitfield 0 selects a ratio of 1.
        Dim n As Boolean = (DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(0)) <> Nothing)
        'n=0 -> use n + f + m
        'n=1 -> use 1

        Dim Nv As Double = DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(1)) + Convert.ToDouble(_divideoffset)
        Dim Mv As Double = DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(2)) + Convert.ToDouble(_divideoffset)

        If n Then
            Return (1)
        Else
            Return Nv + Mv
        End If
    End Function

    Public Overrides Sub divide_to_bitfield(ByVal val As Double)
        ' A ratio of 1 only sets the bypass field in bitfield 0; the two split fields are not
        ' written.
        If val = 1 Then
            DevCommWrapper.SetBitfield(_dividebfs(0), Hex(val))
        Else
            DevCommWrapper.SetBitfield(_dividebfs(0), Hex(0))
            ' Splits the ratio into two near-equal halves. Example: 9 with the offset on gives (9
            ' - 2) / 2 = 3.5, so bitfield 1 gets 3 and bitfield 2 gets 4, which reads back as 4 +
            ' 5 = 9.
            DevCommWrapper.SetBitfield(_dividebfs(1), Hex(Math.Floor((val - 2 * Convert.ToDouble(_divideoffset)) / 2)))
            DevCommWrapper.SetBitfield(_dividebfs(2), Hex(Math.Ceiling((val - 2 * Convert.ToDouble(_divideoffset)) / 2)))
        End If
    End Sub

    Protected Overridable Sub Update_Visibility()

        Dim v As Visibility

        If _expanded Then
            v = Windows.Visibility.Visible
        Else
            ' Hidden, not Collapsed, so the panel's elements keep their layout space while not
            ' shown.
            v = Windows.Visibility.Hidden
        End If

        _expand.Visibility = v
        nEntry.Visibility = v
        fEntry.Visibility = v
        mEntry.Visibility = v
        lv.Visibility = v
        line_div.Visibility = v
        lbl_plus.Visibility = v
        lbl_title.Visibility = v
        lbl_n.Visibility = v
        lbl_f.Visibility = v
        lbl_m.Visibility = v

    End Sub

    Public Property _compressed As Boolean
        Set(value As Boolean)
            ' Setting this also shows or hides the panel at once through Update_Visibility.
            _expanded = Not value
            Update_Visibility()
        End Set
        Get
            Return Not _expanded
        End Get
    End Property

    Private Overloads Sub divVal_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles divEntry.MouseLeftButtonDown
        ' Clicking the read-only summary opens the panel; clicking the "Click to Collapse" label
        ' closes it.
        _expanded = True
        Update_Visibility()

    End Sub

    Private Overloads Sub lv_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles lv.MouseLeftButtonDown
        _expanded = False
        Update_Visibility()
    End Sub

    Private Sub nEntry_KeyDown(sender As Object, e As KeyEventArgs) Handles nEntry.KeyDown
        If e.Key = Key.Enter Then
            Dim val = _nval
            Try
                ' Parses the same way as extractValue: trims the symbol, rounds and takes the
                ' absolute value.
                val = Math.Abs(Math.Round(Convert.ToDecimal(nEntry.Text.Trim(_symbol))))
                ' Clamps to the divide range. Example: with limits 1 to 256, "300" becomes 256 and
                ' "0" becomes 1.
                If _divminimum > val Or val > _divmaximum Then
                    If val < _divminimum Then
                        val = _divminimum
                    Else
                        val = _divmaximum
                    End If
                End If
            Catch ex As FormatException
            Catch ex As NullReferenceException
            Catch ex As IndexOutOfRangeException
                ' Only IndexOutOfRangeException reaches this refresh. The two Catch blocks above
                ' are empty, so they leave val at its last value, which is _nval if the parse
                ' threw.
                entryInput(val, nEntry, _nval, "")
            End Try
            ' Runs after every exception handler as well, so a failed parse keeps the previous
            ' _nval. The downstream frequencies are not recomputed here.
            _nval = val
            ' The box gives up focusability after Enter; Entry_LostFocus turns it back on.
            nEntry.Focusable = False
        End If
    End Sub

    Private Sub Entry_LostFocus(sender As Object, e As RoutedEventArgs) Handles nEntry.LostFocus, fEntry.LostFocus, mEntry.LostFocus
        sender.Focusable = True
        ' Because _nval is both the new value and the backing field, no frequency update runs;
        ' only nEntry's text is reformatted, even when fEntry or mEntry lost focus.
        entryInput(_nval, nEntry, _nval, "")

    End Sub

    Private Sub Entry_MouseDoubleClick(sender As TextBox, e As MouseButtonEventArgs) Handles nEntry.MouseDoubleClick, fEntry.MouseDoubleClick, mEntry.MouseDoubleClick
        sender.SelectAll()
    End Sub

    Private Sub Entry_LostKeyboardFocus(sender As TextBox, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles nEntry.LostKeyboardFocus, fEntry.LostKeyboardFocus, mEntry.LostKeyboardFocus
        sender.Cursor = Cursors.Hand
        sender.BorderThickness = New Thickness(0)
    End Sub

    Private Sub Entry_GotKeyboardFocus(sender As TextBox, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles nEntry.GotKeyboardFocus, fEntry.GotKeyboardFocus, mEntry.GotKeyboardFocus
        sender.Cursor = Cursors.IBeam
        ' The DeepSkyBlue border set in RenderView becomes visible only while a box has keyboard
        ' focus.
        sender.BorderThickness = New Thickness(2)
    End Sub

End Class

''' <summary>
''' Base for expandable items; its three color setters have empty bodies, so calls have an effect
''' only where a subclass overrides them.
''' </summary>
Public Class baseExpanderItem : Inherits baseLevel

    Public Overridable Sub setOutlineColor(ByVal _c As SolidColorBrush)

    End Sub

    Public Overridable Sub setInlineColor(ByVal _c As SolidColorBrush)

    End Sub

    Public Overridable Sub setBorderColor(ByVal _c As SolidColorBrush)

    End Sub

End Class
