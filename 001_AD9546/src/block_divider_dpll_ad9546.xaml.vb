' Extends the fractional DPLL feedback divider with a mode taken from the low bit of the _modebf
' bitfield. Mode 1 with the block expanded shows the zero-delay row and raises HeightScalar from 2
' to 3. With HasSlowModeBug set, mode 1 also flags an error when the output is below the DPLL
' slow-mode limit, and the tooltip then states that limit. initializeBFStates, a mode bitfield
' change and ModeChanged each set Mode, then re-run error_check, Update_fill and Update_nets_freq.
Imports System.Windows

Partial Public Class block_divider_dpll_ad9546

    Inherits baseDividerFractionalAD9546
    ''' <summary>
    ''' Starts empty and needs at least one name before initializeBFStates, because bitfield_to_mode
    ''' reads element 0.
    ''' </summary>
    Public _modebf() As String = {}

#Region "Initialization"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        HasSlowModeBug = Globals.HasSlowModeBug()
        RenderView(MainCanvas)

        lbl_title.Content = "Dpll FB Divider"

        nEntry._divideoffset = True

        fEntry._divmin = 0
        fEntry.divEntry.FontSize = 10
        mEntry.divEntry.FontSize = 10

        _fraclength = 6

        Update_size()

    End Sub
#End Region

#Region "Update element contents"

    Protected Overrides Sub Update_size()
        MyBase.Update_size()

        fracGrid.Width = WidthScalar * _ctrlw
        fracGrid.Height = 2 * _ctrlh

        zdGrid.Width = WidthScalar * _ctrlw
        zdGrid.Height = 1 * _ctrlh

        For Each _div In _divEmbedded.Values

            ' Abs keeps the embedded width non-negative when _ctrlw is under 5.
            _div._width = Math.Abs(_ctrlw - 5)
            _div.Width = _div._width


        Next

        line_div.X2 = _ctrlw / 2
        block.Width = _ctrlw * 1.5
        divViewBox.Width = _ctrlw * 1.5
        divEntry.MinWidth = _ctrlw * 1.5

    End Sub
    Protected Overrides Sub Update_Visibility()
        MyBase.Update_Visibility()

        ' The zero-delay row is shown only in mode 1 while expanded.
        If (Mode = 1 And _expanded) Then
            zdGrid.Visibility = Visibility.Visible
        Else
            zdGrid.Visibility = Visibility.Hidden
        End If

        Update_size()

    End Sub
#End Region

#Region "Input Element Updates"
    Protected Overrides Sub Update_tooltip()
        MyBase.Update_tooltip()

        Dim _temp As String
        _temp = Me.ToolTip

        If (HasSlowModeBug) Then
            _temp += vbNewLine +
            "Int. Zero-Delay Min Freq: " + displaystringunits(MainWindow.FreqLimits.max.dpll.slow_mode, 0)
        End If

        Me.ToolTip = _temp

    End Sub
#End Region

#Region "Event Handlers"

    Public Overrides Sub error_check(Optional ByVal index As Short = 0)
        MyBase.error_check(index)

        ' This check only ever sets ErrorValue to True, so errors found by the base check are
        ' kept.
        If (HasSlowModeBug And Mode = 1) Then
            If (Fout() < MainWindow.FreqLimits.max.dpll.slow_mode) Then
                ErrorValue = True
            End If
        End If
    End Sub

#End Region

#Region "Page Independent Code"
    Protected Function bitfield_to_mode()
        ' Only the lowest bit counts, so a buffered value of 3 gives mode 1 and 2 gives mode 0.
        Return CUShort(GetBitfieldValueBuffer(_modebf(0))) Mod 2
    End Function

    Public Overrides Sub initializeBFStates(Optional ByVal update As Boolean = False)
        Mode = bitfield_to_mode()
        MyBase.initializeBFStates(update)
        error_check()
        Update_fill()
        Update_nets_freq()
    End Sub

    Protected Overrides Sub associateBitfields()
        linkBitfields({_powerbf, _dividebfs, _modebf})
    End Sub

    Protected Overrides Sub bitfield_changed_operations(ByVal name As String)
        If (_modebf.Contains(name)) Then
            Mode = bitfield_to_mode()
            entryInput(bitfield_to_divide)
            error_check()
            Update_fill()
            Update_nets_freq()
        End If
        ' The name reaches the base handler whether or not it was a mode bitfield.
        MyBase.bitfield_changed_operations(name)
    End Sub

    Sub ModeChanged(ByVal selection As UShort)
        ' Any selection folds to 0 or 1; for example, 3 becomes 1.
        Mode = selection Mod 2
        error_check()
        Update_fill()
        Update_nets_freq()
    End Sub

#End Region

#Region "Dependency Properties"

    Property HasSlowModeBug = False
    Public Overloads Property Mode() As UShort
        Get
            Return _mode
        End Get
        Set(ByVal value As UShort)
            ' An unchanged value returns early, so visibility and size are redone only on a real
            ' change.
            If _mode = value Then
                Return
            End If
            _mode = value
            If (_mode = 1 And _expanded) Then
                zdGrid.Visibility = Visibility.Visible
            Else
                zdGrid.Visibility = Visibility.Hidden
            End If
            Update_size()
        End Set
    End Property

    ''' <summary>
    ''' The setter ignores the value and only re-sizes; the height comes from the mode and the
    ''' expanded state.
    ''' </summary>
    Public Overrides Property HeightScalar As Double
        Get
            If (_mode = 1 And _expanded) Then
                Return 3
            Else
                Return 2
            End If
        End Get
        Set(value As Double)
            Update_size()
        End Set
    End Property

#End Region

End Class
