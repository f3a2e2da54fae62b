' Builds the expanded view of a fractional divider from four embedded divider entries and combines
' their values into one divide ratio. RenderView lays the entries out as N plus Frac over Mod,
' with the zero-delay N entry on its own row below. bitfield_to_divide reads the entries according
' to _mode. The maximum properties push each limit to one matching entry. The frequency limits and
' Update_fill are pushed to all four entries.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes

''' <summary>
''' Facilitates sending the "fractional divider" components which comprise a bigger divider
''' </summary>
''' <remarks></remarks>
Public Class baseDividerFractionalAD9546
    Inherits baseDividerExpanding

    'values
    Protected _nval As Double = 1
    Protected _fval As Double = 0
    Protected _mval As Double = 1

    ''' <summary>
    ''' Cached limits for the _nmaximum, _fracmaximum, _modmaximum and _nzdmaximum properties below;
    ''' those setters also copy each value into the matching entry's _divmax.
    ''' </summary>
    Protected _nmax As Int32 = 1
    Protected _fracmax As Int32 = 1
    Protected _modmax As Int32 = 1
    Protected _nzdmax As Int32 = 1

    ''' <summary>
    ''' N-div btf_divider object
    ''' </summary>
    ''' <remarks></remarks>
    Public WithEvents nEntry As New block_divider_embedded

    ''' <summary>
    ''' Fractional-div btf_divider object
    ''' </summary>
    ''' <remarks></remarks>
    Public WithEvents fEntry As New block_divider_embedded

    ''' <summary>
    ''' mod-div btf_divider object
    ''' </summary>
    ''' <remarks></remarks>
    Public WithEvents mEntry As New block_divider_embedded

    ''' <summary>
    ''' Mod Zero-Delay-N divider object
    ''' </summary>
    ''' <remarks></remarks>
    Public WithEvents nzdEntry As New block_divider_embedded

    ''' <summary>
    ''' The line to be used for separation between the divider and the input
    ''' </summary>
    ''' <remarks></remarks>
    Protected line_div As New Line

    ''' <summary>
    ''' a label representing the little "+" symbol used in combining the divider and the fractional component
    ''' </summary>
    ''' <remarks></remarks>
    Protected lbl_plus As New Label

    ''' <summary>
    ''' a grid to be used for the core fractional divider component.
    ''' </summary>
    ''' <remarks></remarks>
    Protected fracGrid As New Grid
    Protected zdGrid As New Grid

    ''' <summary>
    ''' Chooses what bitfield_to_divide reports: 0 gives the fractional ratio n + f/m, and any other
    ''' value gives the zero-delay entry alone.
    ''' </summary>
    Protected _mode As UInt16 = 0

    ''' <summary>
    ''' Holds the same entry objects declared above. RenderView places each entry by its position
    ''' here and uses the key text as its label, so the order of these four pairs decides the
    ''' layout.
    ''' </summary>
    Protected _divEmbedded As New Dictionary(Of String, block_divider_embedded) From {{"N", nEntry}, {"Frac", fEntry}, {"Mod", mEntry}, {"N Zero-Delay:", nzdEntry}}

    Protected Overrides Sub RenderView(cv As Canvas)
        MyBase.RenderView(cv)

        Dim sp2 As New StackPanel
        ' Every entry gets this fixed height, set both as its own _height and as the WPF Height.
        Dim entryHeight As Double = 22

        'manage all the dividers
        For Each d As block_divider_embedded In _divEmbedded.Values
            d.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
            d.VerticalAlignment = System.Windows.VerticalAlignment.Center
            d._transparent = True

            d._height = entryHeight
            d.Height = entryHeight
            d.Width = d._width
            d._symbol = Nothing

            ' Entries start with no frequency bounds; the _fminimum and _fmaximum setters below
            ' later replace these with this block's limits.
            d._fminimum = Double.NegativeInfinity
            d._fmaximum = Double.PositiveInfinity
        Next

        nzdEntry._divideoffset = True

        line_div.StrokeThickness = 1

        line_div.HorizontalAlignment = HorizontalAlignment.Center
        line_div.VerticalAlignment = VerticalAlignment.Center

        lbl_plus.Content = "+"
        lbl_plus.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        lbl_plus.VerticalAlignment = System.Windows.VerticalAlignment.Center
        lbl_plus.Padding = New Thickness(0, 0, 0, 0)

        Dim wrp As New WrapPanel
        Dim sp As New StackPanel

        wrp.VerticalAlignment = Windows.VerticalAlignment.Center
        wrp.HorizontalAlignment = Windows.HorizontalAlignment.Center

        ' Each index gets its own place: N and "+" go into the wrap panel, Frac and Mod build a
        ' stacked fraction with the line as its bar, and the zero-delay entry goes into a separate
        ' grid.
        For o = 0 To (_divEmbedded.Count - 1)


            Dim boxsp As New StackPanel
            Dim lbl As New Label

            lbl.Padding = New Thickness(0, 0, 0, 0)
            lbl.Content = _divEmbedded.Keys(o)
            lbl.HorizontalAlignment = HorizontalAlignment.Center
            lbl.VerticalAlignment = System.Windows.VerticalAlignment.Center
            lbl.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
            lbl.FontSize = 7
            boxsp.VerticalAlignment = VerticalAlignment.Center
            boxsp.HorizontalAlignment = HorizontalAlignment.Center

            boxsp.Children.Add(_divEmbedded.Values(o))

            ' N: label under the box, then the "+" sign to its right.
            If o = 0 Then 'for the nextval
                boxsp.Children.Add(lbl)
                wrp.Children.Add(boxsp)
                wrp.Children.Add(lbl_plus)
            ElseIf o = 1 Then 'numerator
                boxsp.Children.Insert(0, lbl)
                sp.Children.Add(boxsp)
                sp.Children.Add(line_div)
            ElseIf o = 2 Then 'denominator
                boxsp.Children.Add(lbl)
                sp.Children.Add(boxsp)
                wrp.Children.Add(sp)
            ElseIf o = 3 Then ' N ZDM
                boxsp.Children.Insert(0, lbl)
                boxsp.Orientation = Orientation.Horizontal
                zdGrid.Children.Add(boxsp)
            End If
        Next

        fracGrid.Children.Add(wrp)

        ' The fraction sits above the zero-delay row, inside the inherited container whose height
        ' is set by the base class's Update_size.
        sp2.Children.Add(fracGrid)
        sp2.Children.Add(zdGrid)
        container.Children.Add(sp2)

        Update_tooltip()
    End Sub

    Protected Overrides Sub Update_tooltip()
        tooltip = "Click to Expand." + Chr(13) + "Div range: " + _divminimum.ToString + "-" + _divmaximum.ToString + Chr(13) + "Freq range: " + Validator.displaystringunits(_fmin, 0) + " - " + Validator.displaystringunits(_fmaxLimit, 0)
    End Sub

    Public Overrides Sub Update_fill()
        MyBase.Update_fill()

        ' Each entry copies this block's error and power state before redrawing, so the
        ' sub-entries are coloured the same as the parent.
        For Each z As block_divider_embedded In _divEmbedded.Values
            z._error = _error
            z.IsPowered = IsPowered
            z.Update_fill()
        Next

        line_div.Stroke = fgstroke
        lbl_plus.Foreground = fgstroke
    End Sub

    Public Overrides Function bitfield_to_divide() As Object
        Dim ret As Double

        If _mode = 0 Then
            Dim m As Double = mEntry.bitfield_to_divide
            Dim n As Double = nEntry.bitfield_to_divide
            Dim f As Double = fEntry.bitfield_to_divide
            ' Recomputed on every mode-0 call, so the numerator limit always follows the current
            ' Mod value and f/m stays below 1. This overrides any limit set earlier through
            ' _fracmaximum.
            fEntry._divmax = m - 1

            ' With a zero modulus the fractional part is dropped and only N is returned.
            If m = 0 Then 'prevent /0
                ret = n
            Else
                ' Example: n = 10, f = 3, m = 8 gives 10 + 3/8 = 10.375.
                ret = n + f / m
            End If
        Else 'Just return Zero-delay-mode divider
            ret = nzdEntry.bitfield_to_divide
        End If

        Return ret
    End Function

    Public Overrides Sub divide_to_bitfield(ByVal val As Double)

    End Sub

    Public Property _nmaximum As Int32
        Get
            Return _nmax
        End Get
        Set(value As Int32)
            _nmax = value
            nEntry._divmax = _nmax
        End Set
    End Property

    Public Property _fracmaximum As Int32
        Get
            Return _fracmax
        End Get
        Set(value As Int32)
            ' The value stored here only lasts until the next mode-0 call to bitfield_to_divide,
            ' which resets fEntry._divmax to Mod minus one.
            _fracmax = value
            fEntry._divmax = _fracmax
        End Set
    End Property

    Public Property _modmaximum As Int32
        Get
            Return _modmax
        End Get
        Set(value As Int32)
            _modmax = value
            mEntry._divmax = _modmax
        End Set
    End Property

    Public Property _nzdmaximum As Int32
        Get
            Return _nzdmax
        End Get
        Set(value As Int32)
            _nzdmax = value
            nzdEntry._divmax = _nzdmax
        End Set
    End Property


    ''' <summary>
    ''' Stores the limit, copies it into all four entries to replace the unbounded start values,
    ''' then rebuilds the tooltip so its frequency range shows the new minimum.
    ''' </summary>
    Public Overrides Property _fminimum As Double
        Get
            Return _fmin
        End Get
        Set(value As Double)
            _fmin = value
            For Each d As block_divider_embedded In _divEmbedded.Values
                d._fminimum = value
            Next
            Update_tooltip()
        End Set
    End Property

    Public Overrides Property _fmaximum As Double
        Get
            Return _fmaxLimit
        End Get
        Set(value As Double)
            _fmaxLimit = value
            For Each d As block_divider_embedded In _divEmbedded.Values
                ' Mirrors _fminimum: the limit is stored in _fmaxLimit, pushed to every entry, and the
                ' tooltip is rebuilt.
                d._fmaximum = value
            Next
            Update_tooltip()
        End Set
    End Property

End Class
