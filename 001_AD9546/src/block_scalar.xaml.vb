Imports System.Numerics
Imports System.Windows.Input
Imports System.Windows.Media
''' <summary>
''' Interaction logic for block_scalar.xaml
''' </summary>
Public Class block_scalar

    ''' <summary>
    ''' Defines the maximum number that can be interpreted.  Use this to integer range check when adding factors.
    ''' </summary>
    Protected ReadOnly _max As Integer = Integer.MaxValue

    Protected ReadOnly _wiz As Wizard = New Wizard

    ''' <summary>
    ''' Assign cnet to this to update text when factors change
    ''' </summary>
    Public _tb_out As System.Windows.Controls.TextBox = Nothing

    ''' <summary>
    ''' 'Assign network connection input to this to force network connection to recalculate after input factors change.  Note, this triggers freq calcs.
    ''' </summary>
    Public _linkedcnet As net_connector = Nothing

    ''' <summary>
    ''' Input frequency.  Do not change directly, use cnet.Frequency() or block.Frequency().
    ''' </summary>
    Public _freq As Double = 0

    ''' <summary>
    ''' Factored, unitless, rational representation of scaling effect (freq * F = freq_out).  Numerator, Denominator, Factor Output, Link to LCM updater.
    ''' </summary>
    Public _n As Double = 1, _d As Double = 1, _fout As Double = 0 'decimal would be nice but the .cont controls are Double and anyway it drops precision.
    Public _linked_lcm As display_lcm = Nothing

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        update_factors()
    End Sub

    ''' <summary>
    ''' Rebuilds _n/_d from every entry in cb_fec. Each entry's numerator and denominator are split
    ''' into factors and pooled, then the common ones are cancelled. For example, 6/4 and 2/9 reduce
    ''' to 1/3.
    ''' </summary>
    Public Sub update_factors()
        Dim working_numerator() As BigInteger = {},
            working_denominator() As BigInteger = {}
        If Not cb_fec.Items.IsEmpty Then
            For Each fec As String In cb_fec.Items
                ' Entries are only added by btn_add_Click as "num/den", so index 0 and 1 always
                ' exist.
                Dim fec_string() As String = fec.Split("/")
                working_numerator = working_numerator.Concat(_wiz.Primes(Convert.ToDecimal(fec_string(0)))).ToArray
                working_denominator = working_denominator.Concat(_wiz.Primes(Convert.ToDecimal(fec_string(1)))).ToArray
            Next
        End If
        Dim n_d() As BigInteger = _wiz.cancel(working_numerator, working_denominator)
        ' BigInteger goes into Double here, so integers above 2^53 are no longer held exactly.
        _n = n_d(0)
        _d = n_d(1)
        update_display()
        ' The LCM display is refreshed last, after _n and _d hold the new reduced values.
        If Not IsNothing(_linked_lcm) Then _linked_lcm.update()
    End Sub
    ''' <summary>
    ''' Display the current numerator and denominator, perform factored output calculation with those numbers and display.
    ''' </summary>
    Public Sub update_display()
        _num.Text = _n.ToString
        _den.Text = _d.ToString
        ' For example, _freq 100 with _n 3 and _d 4 gives 75.
        _fout = _freq * _n / _d
        If Not IsNothing(_tb_out) Then _tb_out.Text = FormatNumber(_fout, 11)
        ' This recalculates the downstream connection, so every factor change propagates further
        ' frequency calculations.
        If Not IsNothing(_linkedcnet) Then _linkedcnet.Frequency(_fout)
    End Sub
    Private Sub btn_add_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btn_add.Click
        Dim working_num As String = "1",
            working_den As String = "1" 'All strings until put into a list.
        If Validator.IsValidFEC(_add_num) Then 'new numerator, new denominator.
            working_num = _add_num.Text
            If Validator.IsValidFEC(_add_den) Then
                working_den = _add_den.Text
                ' The typed denominator is compared numerically against the bound divided by the
                ' current _d. If it is too large, no entry is added, but both boxes are still
                ' reset.
                If working_den < 8.507059173023462E+37 / _d Then
                    cb_fec.Items.Add(working_num & "/" & working_den)
                    cb_fec.SelectedIndex = cb_fec.Items.Count - 1
                End If
                ' After an accepted or rejected pair, both inputs go back to "1".
                working_num = 1
                working_den = 1
            Else
                ' A valid numerator with an invalid denominator adds nothing; the numerator text
                ' is kept.
                working_den = 1
            End If
        Else
            ' An invalid numerator adds nothing; a valid denominator is kept for the next try.
            working_num = 1
            If Validator.IsValidFEC(_add_den) Then
                working_den = _add_den.Text
            Else
                working_den = 1
            End If
        End If
        _add_num.Text = working_num.ToString
        _add_den.Text = working_den.ToString
        ' Runs even when nothing was added, so the display is recalculated on every click.
        update_factors()
    End Sub

    Private Sub btn_remove_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btn_remove.Click
        If cb_fec.SelectedIndex <> -1 Then
            Dim change_index = cb_fec.SelectedIndex
            cb_fec.Items.RemoveAt(change_index)
            If Not cb_fec.Items.IsEmpty Then
                ' Selection moves to the previous entry, or stays at 0 when the first entry was
                ' removed.
                If change_index <> 0 Then change_index = change_index - 1
                cb_fec.SelectedIndex = change_index
            Else
                ' Setting -1 raises SelectionChanged, which hides the list controls once it is
                ' empty.
                cb_fec.SelectedIndex = -1
            End If
            update_factors()
        End If
    End Sub

    Private Sub btn_clear_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btn_clear.Click
        cb_fec.Items.Clear()
        update_factors()
    End Sub

    Private Sub cb_fec_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cb_fec.SelectionChanged
        If cb_fec.Items.IsEmpty Then
            btn_clear.Visibility = Visibility.Hidden
            btn_remove.Visibility = Visibility.Hidden
            cb_fec.Visibility = Visibility.Hidden
        Else
            btn_clear.Visibility = Visibility.Visible
            btn_remove.Visibility = Visibility.Visible
            cb_fec.Visibility = Visibility.Visible
        End If
    End Sub

#Region "tb animations."
    Private Sub _tb_LostKeyboardFocus(sender As System.Windows.Controls.TextBox, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles _add_den.LostKeyboardFocus, _add_num.LostKeyboardFocus
        sender.BorderBrush = Brushes.Black
    End Sub
    Private Sub _tb_GotKeyboardFocus(sender As System.Windows.Controls.TextBox, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles _add_den.GotKeyboardFocus, _add_num.GotKeyboardFocus
        sender.BorderBrush = Brushes.DeepSkyBlue
    End Sub
    Private Sub _tb_MouseDoubleClick(sender As System.Windows.Controls.TextBox, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles _add_den.MouseDoubleClick, _add_num.MouseDoubleClick
        sender.SelectAll()
    End Sub
    Private Sub _tb_n_KeyDown(sender As System.Windows.Controls.TextBox, e As System.Windows.Input.KeyEventArgs) Handles _add_num.KeyDown
        If e.Key = Key.Return Then
            _add_den.Focus()
            _add_den.SelectAll()
        End If
    End Sub
    Private Sub _tb_d_KeyDown(sender As System.Windows.Controls.TextBox, e As System.Windows.Input.KeyEventArgs) Handles _add_den.KeyDown
        ' Only moves focus to Add; the click still has to be made.
        If e.Key = Key.Return Then btn_add.Focus()
    End Sub
#End Region

    Private Sub collapsed_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gdCollapsed.MouseLeftButtonDown, spCollapse.MouseLeftButtonDown
        If gbEdit.Visibility = Windows.Visibility.Hidden Then
            ' GetValue returns NaN when spEdit has no explicit Height, which restores auto sizing.
            gbEdit.Height = spEdit.GetValue(HeightProperty)
            gbEdit.Visibility = Windows.Visibility.Visible
            _add_den.Focus()
            _add_den.SelectAll()
        Else
            gbEdit.Visibility = Windows.Visibility.Hidden
            ' Hidden still reserves layout space, so Height is zeroed to collapse the group.
            gbEdit.Height = 0
        End If
    End Sub
End Class
