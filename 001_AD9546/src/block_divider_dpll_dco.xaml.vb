' A fractional divider block for the DPLL DCO. Its value is an integer part (nEntry) plus a tuning
' word (fEntry) over a fixed modulus of 2^30. The constructor sets the labels and lower limits,
' and makes the modulus entry a fixed display of 2^30. bitfield_to_divide rebuilds the divide
' ratio from the bitfields. Update_size widens the block and places the entries and labels around
' it.
Imports System.Windows
Imports System.Windows.Controls

Public Class block_divider_dpll_dco
    Inherits baseDividerFractional

    Sub New()
        InitializeComponent()
        RenderView(MainCanvas)
        lbl_title.Content = "Dpll DCO"
        lbl_n.Content = "Sdm Int"
        lbl_f.Content = "FTW"
        lbl_m.Content = ""

        ' The integer part may not go below 6, while the tuning word and modulus entries start at
        ' 0.
        nEntry._divmin = 6
        mEntry._divmin = 0
        fEntry.divEntry.FontSize = 9
        fEntry._divmin = 0
        mEntry.divEntry.Focusable = False
        mEntry.divEntry.FontSize = 9
        ' The modulus cannot be edited and shows 2^30 = 1073741824 with no decimals.
        mEntry.divEntry.Text = FormatNumber(Math.Pow(2, 30), 0)
        mEntry.Cursor = Windows.Input.Cursors.Arrow        'Change cursor curtosy of parent, to avoid cursor change when moving over
        mEntry.divEntry.Cursor = Windows.Input.Cursors.Arrow
        _fraclength = 6

        MainGrid.Children.Add(lbl_n)
        MainGrid.Children.Add(lbl_f)
        MainGrid.Children.Add(lbl_m)

    End Sub

    Protected Overrides Sub Update_size()
        MyBase.Update_size()
        ' The block and its text entry are 1.3 times the base control width, which leaves room for
        ' the long tuning word.
        block.Width = _ctrlw * 1.3
        divEntry.Width = _ctrlw * 1.3

        Dim _verticaloffset As Integer = 8
        mEntry._width = _ctrlw
        fEntry._width = _ctrlw
        mEntry.Margin = New System.Windows.Thickness(0, 1, 0, -1)
        fEntry.Margin = New System.Windows.Thickness(-1, -21, 1, 21)
        lbl_n.Margin = New System.Windows.Thickness(-3, 13, _ctrlw + 3, -13)
        lbl_f.Margin = New System.Windows.Thickness(_ctrlw, -_verticaloffset, 0, _ctrlh + _verticaloffset)
        lbl_m.Margin = New System.Windows.Thickness(_ctrlw, _ctrlh + _verticaloffset, 0, -_verticaloffset)

    End Sub

    'read divide from bitfields
    Public Overrides Function bitfield_to_divide()
        Dim n As Double = nEntry.bitfield_to_divide
        Dim f As Double = fEntry.bitfield_to_divide
        ' The modulus is always 2^30, not read from mEntry, so n = 6 and f = 536870912 give 6 +
        ' 0.5 = 6.5.
        Dim m As Double = Math.Pow(2, 30)

        ' In history mode, when the bitfield at _dividebfs(2) is non-zero, the fraction comes from
        ' the bitfield at _dividebfs(3) instead of fEntry. This path needs at least four entries
        ' in _dividebfs.
        If MainWindow._useHistory Then
            'bf_sdm_dither is LSB of sdm_frac bitfield
            If DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(2)) <> 0 Then
                Dim _sdmFrac As Double = DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(3))
                Return n + _sdmFrac / m
            Else
                Return n + f / m
            End If
        Else
            Return n + f / m
        End If
    End Function

 
End Class
