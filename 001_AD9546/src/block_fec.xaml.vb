' Scales an incoming frequency by the product of a user-edited list of ratio steps and forwards
' the result. Each step is held as "num/den" text in cb_fec. update_factors factors every step
' through _wiz and stores the combined ratio in _n and _d. update_display then computes _fout and
' pushes it to the output box, the linked connector, each linked scalar and the linked LCM
' display. Any change to the list or to the input frequency must therefore end in one of these two
' methods.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Input

Public Class block_fec
    Inherits baseBlock

    Protected _max As Integer = Int32.MaxValue
    Protected _wiz As New Wizard
    Public _tb_out As TextBox = Nothing
    Public _linkedcnet As net_connector = Nothing
    Public _linkedscalar() As block_scalar = Nothing

    Public _freq As Double = Nothing
    ''' <summary>
    ''' _n and _d hold the combined ratio, and 1/1 passes the input through unchanged;
    ''' update_factors overwrites both from the list in the constructor.
    ''' </summary>
    Public _n As Double = 1
    Public _d As Double = 1
    Public _fout As Double = 0

    Public _linked_lcm As display_lcm = Nothing

    Sub New()
        InitializeComponent()
        ' ReDim uses _net_io_lindex as the upper bound of net_io; only slot 0 is filled here, as
        ' this block's connector with a back reference to the block.
        ReDim net_io(_net_io_lindex)
        net_io(0) = New net_connector
        net_io(0)._index = 0
        net_io(0).block = Me

        update_factors()
    End Sub

    Overrides Sub Frequency(ByVal _fin As Double, ByVal index As UInt16)
        _freq = _fin
        update_display()
    End Sub

    Sub update_factors()
        ' The factor lists from _wiz.Primes for every numerator and every denominator are
        ' concatenated into two flat arrays, so the whole chain reaches _wiz.cancel in one call
        ' rather than step by step; an empty list leaves both arrays empty.
        Dim numeratorPrimes() As Numerics.BigInteger = {}
        Dim denominatorPrimes() As Numerics.BigInteger = {}
        If Not cb_fec.Items.IsEmpty Then
            For Each step_fec As String In cb_fec.Items
                Dim _token() As String = step_fec.Split("/")
                numeratorPrimes = (numeratorPrimes.Concat(_wiz.Primes(Convert.ToDecimal(_token(0))))).ToArray
                denominatorPrimes = (denominatorPrimes.Concat(_wiz.Primes(Convert.ToDecimal(_token(1))))).ToArray
            Next
        End If

        ' Elements 0 and 1 of the result become the overall numerator and denominator, converted
        ' from BigInteger to Double, so very large values lose exactness.
        Dim _ratio() As Numerics.BigInteger = _wiz.cancel(numeratorPrimes, denominatorPrimes)
        _n = _ratio(0)
        _d = _ratio(1)

        update_display()
    End Sub

    Sub update_display()
        _num.Text = _n.ToString
        _den.Text = _d.ToString

        ' Example: an input of 100 with _n = 3 and _d = 2 gives _fout = 150. _freq starts as
        ' Nothing, which is 0 for a Double, so the output is 0 until Frequency is called.
        _fout = _freq * _n / _d

        If Not IsNothing(_tb_out) Then
            _tb_out.Text = FormatNumber(_fout, 11)
        End If

        'Link the block output to something
        If Not IsNothing(_linkedcnet) Then
            _linkedcnet.Frequency(_fout)
        End If

        If Not IsNothing(_linkedscalar) Then
            For Each scalar As block_scalar In _linkedscalar
                scalar._freq = _fout
                scalar.update_display()
            Next
        End If

        If Not IsNothing(_linked_lcm) Then
            _linked_lcm.update()
        End If

    End Sub


    ''' User interface
    Private Sub btn_add_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_add.Click
        Dim s_num As String
        Dim s_den As String
        If Validator.IsValidFEC(_add_num) Then
            s_num = _add_num.Text
            If Validator.IsValidFEC(_add_den) Then
                s_den = _add_den.Text
                ' Comparing each new factor against the bound divided by the current ratio keeps
                ' the product of the running ratio and the new step below that bound. The text is
                ' compared as a number through implicit conversion. A step that fails this check
                ' is not added.
                If s_den < 8.507059173023462E+37 / _d And s_num < 8.507059173023462E+37 / _n Then
                    cb_fec.Items.Add(s_num & "/" & s_den)
                    cb_fec.SelectedIndex = cb_fec.Items.Count - 1
                End If
                s_num = 1
                s_den = 1
            Else
                s_den = 1
            End If
        Else
            ' An invalid numerator is reset to 1, while a valid denominator is kept so only the
            ' bad field needs retyping.
            s_num = 1
            If Validator.IsValidFEC(_add_den) Then
                s_den = _add_den.Text
            Else
                s_den = 1
            End If
        End If

        _add_num.Text = s_num.ToString
        _add_den.Text = s_den.ToString

        update_factors()
    End Sub

    Private Sub btn_remove_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_remove.Click
        If cb_fec.SelectedIndex <> -1 Then
            Dim i As Integer = cb_fec.SelectedIndex
            cb_fec.Items.RemoveAt(i)
            ' Selection moves to the item before the removed one, or to index 0 when the first
            ' item was removed; e.g. removing index 2 of four selects index 1.
            If Not cb_fec.Items.IsEmpty Then
                If i <> 0 Then
                    i -= 1
                End If
                cb_fec.SelectedIndex = i
            Else
                cb_fec.SelectedIndex = -1
            End If
            update_factors()
        End If
    End Sub

    Private Sub btn_clear_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_clear.Click
        cb_fec.Items.Clear()
        update_factors()
    End Sub

    Private Sub cb_fec_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cb_fec.SelectionChanged
        'Respond to a selection change

        'Hide the buttons and the list if the list is empty
        If cb_fec.Items.IsEmpty Then
            ' btn_add_Click and btn_remove_Click set SelectedIndex, which raises this handler and
            ' keeps these controls' visibility in step with the list.
            btn_clear.Visibility = Windows.Visibility.Hidden
            btn_remove.Visibility = Windows.Visibility.Hidden
            cb_fec.Visibility = Windows.Visibility.Hidden
        Else
            btn_clear.Visibility = Windows.Visibility.Visible
            btn_remove.Visibility = Windows.Visibility.Visible
            cb_fec.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub _tb_LostKeyboardFocus(ByVal sender As System.Windows.Controls.TextBox, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles _add_num.LostKeyboardFocus, _add_den.LostKeyboardFocus
        ' Change border color to Normal
        sender.BorderBrush = Brushes.Black
    End Sub
    Private Sub _tb_GotKeyboardFocus(ByVal sender As System.Windows.Controls.TextBox, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles _add_num.GotKeyboardFocus, _add_den.GotKeyboardFocus
        ' Highlight border color if the text box has focus
        sender.BorderBrush = Brushes.DeepSkyBlue
    End Sub
    Private Sub _tb_MouseDoubleClick(ByVal sender As System.Windows.Controls.TextBox, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles _add_num.MouseDoubleClick, _add_den.MouseDoubleClick
        ' Available to all textbox
        ' Else user has to select text manually
        sender.SelectAll()
    End Sub

    ''' <summary>
    ''' Enter moves from the numerator box to the denominator box, and from there to the add button,
    ''' so a step can be entered without the mouse.
    ''' </summary>
    Private Sub _tb_n_KeyDown(ByVal sender As System.Windows.Controls.TextBox, ByVal e As System.Windows.Input.KeyEventArgs) Handles _add_num.KeyDown
        If (e.Key = Key.Enter) Then
            _add_den.Focus()
            _add_den.SelectAll()
        End If
    End Sub
    Private Sub _tb_d_KeyDown(ByVal sender As System.Windows.Controls.TextBox, ByVal e As System.Windows.Input.KeyEventArgs) Handles _add_den.KeyDown
        If (e.Key = Key.Enter) Then
            btn_add.Focus()
        End If
    End Sub

    Private Sub collapsed_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gdCollapsed.MouseLeftButtonDown, spCollapse.MouseLeftButtonDown
        If gbEdit.Visibility = Windows.Visibility.Hidden Then
            ' When opened, the edit group takes the height set on spEdit; when hidden, its height
            ' is set to 0 so it takes no space in the layout.
            gbEdit.Height = spEdit.GetValue(FrameworkElement.HeightProperty)
            gbEdit.Visibility = Windows.Visibility.Visible
            _add_num.Focus()
            ' Available to all textbox
            ' Else user has to select text manually
            _add_num.SelectAll()
        Else
            gbEdit.Visibility = Windows.Visibility.Hidden
            gbEdit.Height = 0
        End If
    End Sub
End Class
