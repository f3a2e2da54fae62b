' Sets up a fractional divider block as the DPLL NCO, whose ratio is a fixed 2^48 modulus over the
' frequency tuning word (FTW). The constructor relabels the block, shows the modulus as a
' read-only entry and sets the fraction length to 6. Update_size stacks the FTW entry over the
' modulus entry with a line between them, all sized from _ctrlw and _ctrlh. Update_Visibility
' hides the integer entry and the plus label. bitfield_to_divide computes the ratio shown by the
' block.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Newtonsoft.Json.Linq
Public Class block_divider_dpll_dds_nco
    Inherits baseDividerFractional

    Protected _fracmin As ULong = 0
    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        RenderView(MainCanvas)
        lbl_title.Content = "DPLL NCO"
        lbl_f.Content = "FTW"
        lbl_m.Content = ""
        mEntry._divmin = 0
        fEntry.divEntry.FontSize = 9
        fEntry._divmin = 0
        ' The modulus entry only displays the fixed 2^48 used in bitfield_to_divide; without focus
        ' and with an arrow cursor it cannot be edited.
        mEntry.divEntry.Focusable = False
        mEntry.divEntry.FontSize = 9
        mEntry.divEntry.Text = FormatNumber(2 ^ 48, 0)
        mEntry.Cursor = Cursors.Arrow
        mEntry.divEntry.Cursor = Cursors.Arrow

        _fraclength = 6
        MainGrid.Children.Add(lbl_f)
        MainGrid.Children.Add(lbl_m)
        ' A z-index of 1 draws the FTW entry above siblings left at the default of 0 where they
        ' overlap.
        Panel.SetZIndex(fEntry, 1)
    End Sub

    Protected Overrides Sub Update_size()
        MyBase.Update_size()
        block.Width = _ctrlw * 1.3

        divViewBox.Width = _ctrlw * 1.3
        divEntry.MinWidth = _ctrlw * 1.3
        _expand.Width = _ctrlw * 1.5

        Dim stroke As Double = 4
        mEntry._width = _ctrlw * 1.4
        fEntry._width = _ctrlw * 1.4

        ' Each entry is shifted left by half its width; with _ctrlw 50 the width is 70, giving
        ' margins of -35 and 35, and stroke moves it vertically clear of the line.
        fEntry.Margin = New Thickness(-fEntry._width / 2, -2 - stroke, fEntry._width / 2, 2 + stroke)
        mEntry.Margin = New Thickness(-mEntry._width / 2, -_ctrlh / 2 - stroke, mEntry._width / 2, _ctrlh / 2 + stroke)
        nEntry.Margin = New Thickness(-_ctrlw / 2, -_ctrlh / 2 - stroke, _ctrlw / 2, _ctrlh / 2 + stroke)

        lbl_n.Margin = New Thickness(0)
        lbl_m.Margin = New Thickness(0)

        lbl_f.Margin = New Thickness(0, _ctrlh / 2 + 2 - stroke, 0, -_ctrlh / 2 - 2 + stroke)


        line_div.X1 = 0
        line_div.X2 = mEntry._width
        line_div.Margin = New Thickness(0, 2 - stroke, 0, -2 + stroke)
    End Sub

    Protected Overrides Sub Update_Visibility()
        MyBase.Update_Visibility()
        nEntry.Visibility = Windows.Visibility.Collapsed
        lbl_plus.Visibility = Windows.Visibility.Collapsed
    End Sub
    Public Property _fracminimum As ULong
        Set(value As ULong)
            _fracmin = value
            ' Keeps the FTW entry's minimum the same as this property's value.
            fEntry._divmin = _fracmin
        End Set
        Get
            Return _fracmin

        End Get
    End Property

    Public Overrides Function bitfield_to_divide()
        Dim ftw As Double = fEntry.bitfield_to_divide 'ftw field value
        ' For example, an FTW of 2^47 gives 2^48 / 2^47 = 2; a zero FTW makes the Double division
        ' return Infinity.
        Dim modulus As Double = 2 ^ 48
        If MainWindow._useHistory Then
            ' When _useHistory is set and the feedback divider field is nonzero, that field replaces the
            ' FTW as the denominator.
            If DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(1)) <> 0 Then 'check if NCO Feedback Divider is not 0

                Dim feedbackDivide As Double = DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(1))
                Return modulus / feedbackDivide
            Else
                Return modulus / ftw
            End If
        Else
            Return modulus / ftw
        End If
    End Function

End Class
