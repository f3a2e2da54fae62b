' Shows a divider whose ratio is a mixed fraction n + f/m, built from three embedded divider
' entries in a pop-out panel over the base divider's read-only value box. Clicking the value box
' opens the panel. Clicking the small collapse label, or the panel rectangle losing touch capture,
' hides it again, and Update_Visibility applies the state to every panel element. Reading the
' divide value pulls each entry's own bitfield value and combines them, while entryInput stores
' the result and shows it with a fixed number of decimals. Frequency limits, maximums, error and
' power state set on this block are pushed down to the three entries, so they check and colour
' themselves the same way.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Shapes
Imports System.Windows.Input

Public Class baseDividerFractional

    Inherits baseDivider


    ''' <summary>
    ''' Starts collapsed: RenderView ends with Update_Visibility, which hides the panel until the
    ''' block is expanded.
    ''' </summary>
    Protected _expanded As Boolean = False

    Protected _nval As Double = 1.0
    Protected _fval As Double = 0.0
    Protected _mval As Double = 1.0

    ''' <summary>
    ''' Upper bounds for the whole-part, fraction and modulus entries, all 1 by default; the
    ''' matching properties below copy each one into its entry's _divmax.
    ''' </summary>
    Protected _nmax As ULong = 1
    Protected _fracmax As ULong = 1
    Protected _modmax As ULong = 1

    ''' <summary>
    ''' Number of decimals entryInput passes to FormatNumber when showing the combined ratio.
    ''' </summary>
    Public _fraclength As Integer = 4

    ''' <summary>
    ''' Background rectangle of the pop-out panel; losing touch capture on it collapses the panel.
    ''' </summary>
    Protected WithEvents _expand As New Rectangle
    ''' <summary>
    ''' Entry for the whole part n; fEntry holds the fraction numerator f and mEntry the modulus m,
    ''' combined as n + f/m.
    ''' </summary>
    Public WithEvents nEntry As New block_divider_embedded
    Public WithEvents fEntry As New block_divider_embedded
    Public WithEvents mEntry As New block_divider_embedded

    ''' <summary>
    ''' Small collapse label; a left click on it hides the panel.
    ''' </summary>
    Protected WithEvents lv As New Label
    Protected line_div As New Line
    Protected lbl_plus As New Label
    Protected lbl_title As New Label
    Protected lbl_n As New Label
    Protected lbl_f As New Label
    Protected lbl_m As New Label


    Protected Overrides Sub RenderView(ByVal cv As Canvas)
        MyBase.RenderView(cv)

        ' The combined value is only shown here and is changed through the three entries, so the
        ' main box takes no typing or focus; a left click on it opens the panel instead.
        divEntry.IsReadOnly = True
        divEntry.Focusable = False

        Dim entryHeight As Double = 22.0

        nEntry.HorizontalAlignment = HorizontalAlignment.Center
        nEntry.VerticalAlignment = VerticalAlignment.Center
        nEntry._transparent = True
        nEntry._height = entryHeight
        ' No prefix symbol and unbounded frequency limits; the _fminimum and _fmaximum setters
        ' overwrite these with the block's own limits.
        nEntry._symbol = Chr(0)
        nEntry._fminimum = Double.NegativeInfinity
        nEntry._fmaximum = Double.PositiveInfinity

        fEntry._height = entryHeight
        fEntry.HorizontalAlignment = HorizontalAlignment.Center
        fEntry.VerticalAlignment = VerticalAlignment.Center
        fEntry._transparent = True
        fEntry._symbol = Chr(0)
        fEntry._fminimum = Double.NegativeInfinity
        fEntry._fmaximum = Double.PositiveInfinity

        mEntry._height = entryHeight
        mEntry.HorizontalAlignment = HorizontalAlignment.Center
        mEntry.VerticalAlignment = VerticalAlignment.Center
        mEntry._transparent = True
        mEntry._symbol = Chr(0)
        mEntry._fminimum = Double.NegativeInfinity
        mEntry._fmaximum = Double.PositiveInfinity


        line_div.StrokeThickness = 1.0
        line_div.HorizontalAlignment = HorizontalAlignment.Center
        line_div.VerticalAlignment = VerticalAlignment.Center

        lv.Content = "Click to Collapse"
        lv.ToolTip = "Click to Collapse Block"
        lv.Cursor = Input.Cursors.Hand

        lv.HorizontalAlignment = HorizontalAlignment.Left
        lv.VerticalAlignment = VerticalAlignment.Bottom
        lv.FontSize = 7.0
        lv.Padding = New Thickness(3, 0, 0, 2)

        lbl_plus.Content = "+"
        lbl_plus.HorizontalAlignment = HorizontalAlignment.Center
        lbl_plus.VerticalAlignment = VerticalAlignment.Center

        lbl_title.HorizontalAlignment = HorizontalAlignment.Left
        lbl_title.VerticalAlignment = VerticalAlignment.Top
        lbl_title.FontSize = 8.0
        lbl_title.Foreground = Media.Brushes.Blue
        lbl_title.Padding = New Thickness(3, 1, 0, 0)

        lbl_n.HorizontalAlignment = HorizontalAlignment.Center
        lbl_n.VerticalAlignment = VerticalAlignment.Center
        lbl_n.HorizontalContentAlignment = HorizontalAlignment.Center
        lbl_n.FontSize = 7.0

        lbl_f.HorizontalAlignment = HorizontalAlignment.Center
        lbl_f.VerticalAlignment = VerticalAlignment.Center
        lbl_f.HorizontalContentAlignment = HorizontalAlignment.Center
        lbl_f.FontSize = 7.0

        lbl_m.HorizontalAlignment = HorizontalAlignment.Center
        lbl_m.VerticalAlignment = VerticalAlignment.Center
        lbl_m.HorizontalContentAlignment = HorizontalAlignment.Center
        lbl_m.FontSize = 7.0

        _expand.UseLayoutRounding = True
        _expand.RadiusX = 1.0
        _expand.RadiusY = 1.0
        ' Grid children added later draw on top, so the panel rectangle goes in first and the
        ' entries and labels sit above it.
        MainGrid.Children.Add(_expand)

        MainGrid.Children.Add(nEntry)
        MainGrid.Children.Add(fEntry)
        MainGrid.Children.Add(mEntry)

        MainGrid.Children.Add(lv)
        MainGrid.Children.Add(line_div)

        MainGrid.Children.Add(lbl_plus)


        MainGrid.Children.Add(lbl_title)

        ' The tooltip is built once here and rebuilt by the limit setters whenever a frequency
        ' limit changes.
        Update_tooltip()
        Update_Visibility()
    End Sub

    Protected Overrides Sub Update_tooltip()
        ' The upper frequency comes from _fmaxLimit, which is where _fmaximum stores its value in this
        ' class.
        Me.ToolTip = ("Click to Expand." & Chr(13) & _
                    "Div range: " & _divminimum.ToString & "-" & _divmaximum.ToString & Chr(13) & _
                    "Freq range: ") + displaystringunits(_fmin, 0) + " - " + displaystringunits(_fmaxLimit, 0)
    End Sub

    Public Overrides Sub entryInput(ByVal val As Double)

        ' Only a changed value updates the stored ratio and re-runs the frequency update, so
        ' repeating the same input does not ripple through the nets; the text is refreshed either
        ' way.
        If val <> _divVal Then
            _divVal = val
            Update_nets_freq()
        End If

        ' With the default four decimals, 10.25 formats as 10.2500; its last two characters are
        ' zeros, so the trailing zeros are trimmed to 10.25 and one zero is restored, giving
        ' 10.250. A whole 10 goes 10.0000, then 10., then 10.0, while 10.2513 keeps all four
        ' decimals.
        Dim tempstr As String = FormatNumber(_divVal, _fraclength)
        If tempstr(tempstr.Length - 1) = "0" And tempstr(tempstr.Length - 2) = "0" Then
            tempstr = tempstr.TrimEnd("0"c) + "0"
        End If

        divEntry.Text = _symbol + tempstr
    End Sub

    Public Overrides Sub Update_fill()
        MyBase.Update_fill()

        _expand.Fill = bgfill
        _expand.Stroke = fgstroke

        ' Each entry takes this block's error and power state before refreshing, so the panel is
        ' coloured like the block itself.
        nEntry._error = _error
        nEntry.IsPowered = IsPowered
        nEntry.Update_fill()

        fEntry._error = _error
        fEntry.IsPowered = IsPowered
        fEntry.Update_fill()

        mEntry._error = _error
        mEntry.IsPowered = IsPowered
        mEntry.Update_fill()

        line_div.Stroke = fgstroke
        lbl_plus.Foreground = fgstroke
    End Sub

    Protected Overrides Sub Update_size()
        MyBase.Update_size()
        ' The panel rectangle is twice the block's width and height, so the expanded panel is
        ' larger than the block.
        _expand.Width = 2 * _ctrlw
        _expand.Height = 2 * _ctrlh

        ' Each entry is four units narrower than the block; Math.Abs keeps the width positive if
        ' the block is narrower than four units.
        nEntry._width = Math.Abs(_ctrlw - 4.0)
        nEntry.Margin = New Thickness(1, -(12), (2 * _ctrlw) - 1, 12)

        fEntry._width = Math.Abs(_ctrlw - 4.0)
        ' The negative top and positive bottom margins lift fEntry above the division line, while
        ' mEntry's small offset places it just below, stacking f over m.
        fEntry.Margin = New Thickness(3, -(21), -(3), 21)

        mEntry._width = Math.Abs(_ctrlw - 4.0)
        mEntry.Margin = New Thickness(3, (1), -(3), -(1))

        ' The division line spans half the block width and starts one block width in from the left
        ' of its cell.
        line_div.X2 = _ctrlw / 2
        line_div.Margin = New Thickness(_ctrlw, 2, 0, 0)
    End Sub

    Public Overrides Function bitfield_to_divide() As Object
        ' m is read first so the numerator limit can follow it: f may go up to m - 1 before the
        ' ratio is built.
        Dim m_ As Double = mEntry.bitfield_to_divide

        Dim n_ As Double = nEntry.bitfield_to_divide
        Dim f_ As Double = fEntry.bitfield_to_divide

        ' This replaces any limit set through _fracmaximum each time the divide value is read.
        fEntry._divmax = m_ - 1

        ' A zero modulus returns only n instead of dividing by zero. For example, n = 10, f = 1
        ' and m = 4 give 10 + 1/4 = 10.25.
        If m_ = 0 Then
            Return n_
        Else
            Return n_ + f_ / m_
        End If
    End Function

    Public Overrides Sub divide_to_bitfield(val As Double)
    End Sub

#Region "positioning"
    Protected Overridable Sub Update_Visibility()
        Dim _v As System.Windows.Visibility
        If _expanded Then
            _v = Visibility.Visible
        Else
            ' Hidden rather than Collapsed keeps the elements in the layout, so the grid does not
            ' resize as the panel opens or closes.
            _v = Visibility.Hidden
        End If

        _expand.Visibility = _v
        nEntry.Visibility = _v
        fEntry.Visibility = _v
        mEntry.Visibility = _v

        lv.Visibility = _v
        line_div.Visibility = _v
        lbl_plus.Visibility = _v
        lbl_title.Visibility = _v
        lbl_n.Visibility = _v
        lbl_f.Visibility = _v
        lbl_m.Visibility = _v
    End Sub


    ''' <summary>
    ''' Inverse view of _expanded; setting it also refreshes the panel visibility.
    ''' </summary>
    Public Property _compressed() As Boolean
        Get
            Return Not _expanded
        End Get
        Set(ByVal value As Boolean)
            _expanded = Not value
            Update_Visibility()
        End Set
    End Property

    ''' <summary>
    ''' Each maximum setter stores the value and copies it into the matching entry's _divmax; the
    ''' getters return only the stored copy.
    ''' </summary>
    Public Property _nmaximum() As ULong
        Get
            Return _nmax
        End Get
        Set(ByVal val As ULong)
            _nmax = val
            nEntry._divmax = _nmax
        End Set
    End Property

    Public Property _fracmaximum() As ULong
        Get
            Return _fracmax
        End Get
        Set(ByVal val As ULong)
            _fracmax = val
            fEntry._divmax = _fracmax
        End Set
    End Property

    Public Property _modmaximum() As ULong
        Get
            Return _modmax
        End Get
        Set(ByVal val As ULong)
            _modmax = val
            mEntry._divmax = _modmax
        End Set
    End Property

    ''' <summary>
    ''' Frequency limits are kept on this block and copied to all three entries, then the tooltip is
    ''' rebuilt to show the new range.
    ''' </summary>
    Public Overrides Property _fminimum() As Double
        Get
            Return _fmin
        End Get
        Set(ByVal val As Double)
            _fmin = val
            nEntry._fminimum = val
            fEntry._fminimum = val
            mEntry._fminimum = val
            Update_tooltip()
        End Set
    End Property

    Public Overrides Property _fmaximum() As Double
        Get
            Return _fmaxLimit
        End Get
        Set(ByVal val As Double)
            _fmaxLimit = val
            nEntry._fmaximum = val
            fEntry._fmaximum = val
            mEntry._fmaximum = val
            Update_tooltip()
        End Set
    End Property

    ''' <summary>
    ''' Clicking the read-only value box opens the panel.
    ''' </summary>
    Private Sub divVal_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles divEntry.MouseLeftButtonDown
        'show entry elements
        _expanded = True
        Update_Visibility()
    End Sub

    Private Sub lv_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles lv.MouseLeftButtonDown
        'hide entry elements
        _expanded = False
        Update_Visibility()
    End Sub

    ''' <summary>
    ''' The panel also collapses when its background rectangle loses touch capture.
    ''' </summary>
    Private Sub auto_collapse(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles _expand.LostTouchCapture
        _expanded = False
        Update_Visibility()
    End Sub
#End Region

End Class
