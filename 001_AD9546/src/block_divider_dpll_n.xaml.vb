' A DPLL feedback divider block that shows N + Frac / Mod. Which reference it describes is read
' from the bitfields. bitfield_to_selection picks _sel from the reference bitfield when manual
' selection is on, and from the selection bitfield otherwise. It then hands _sel to the three
' child entries and reloads each of them, and reloads the block's own ratio last.
' initializeBFStates, and any change to a selection, reference or manual-select bitfield, run that
' read and then error_check, Update_fill and Update_nets_freq in that order.
Imports System.Windows
Imports System.Windows.Controls

Public Class block_divider_dpll_n
    Inherits baseDividerFractional

    'local bitfields
    Public _selectionbf As String() = {}
    Public _refbf As String() = {}
    Public _manselbf As String() = {}
    Public _sel As Integer = 0 ' 0 if reference chosen, 1 if selection chosen

    Sub New()
        InitializeComponent()
        RenderView(MainCanvas)
        lbl_title.Content = "Dpll FB Divider"
        lbl_n.Content = "N"
        lbl_f.Content = "Frac"
        lbl_m.Content = "Mod"
        nEntry._divideoffset = True
        fEntry._divmin = 0
        fEntry.divEntry.FontSize = 10
        mEntry.divEntry.FontSize = 10
        _fraclength = 6
        MainGrid.Children.Add(lbl_n)
        MainGrid.Children.Add(lbl_f)
        MainGrid.Children.Add(lbl_m)
    End Sub

    'MEANT TO OVERRIDE THIS FUNCTION
    Protected Overrides Sub Update_size()
        MyBase.Update_size()
        block.Width = _ctrlw * 1.5
        divEntry.Width = _ctrlw * 1.5
        lbl_n.Margin = New System.Windows.Thickness(-1, 13, _ctrlw + 1, -13)
        lbl_f.Margin = New System.Windows.Thickness(_ctrlw, -8, 0, _ctrlh + 8)
        lbl_m.Margin = New System.Windows.Thickness(_ctrlw, _ctrlh + 9, 0, -9)
    End Sub

    'MEANT TO OVERRIDE THIS FUNCTION
    'read selection from bitfields
    'update child values to match read selection
    Protected Overridable Function bitfield_to_selection()
        ' Manual selection takes the index from _refbf, and otherwise the index comes from
        ' _selectionbf.
        If bitfield_to_mansel() Then
            _sel = CInt(DevCommWrapper.GetBitfieldValueBuffer(_refbf(0)))
        Else
            _sel = CInt(DevCommWrapper.GetBitfieldValueBuffer(_selectionbf(0)))
        End If
        ' Each child gets the new _sel before it reloads from its bitfields, and the combined
        ' ratio is reloaded only after all three, so it uses their fresh values.
        nEntry._sel = _sel
        nEntry.entryInput(nEntry.bitfield_to_divide)
        fEntry._sel = _sel
        fEntry.entryInput(fEntry.bitfield_to_divide)
        mEntry._sel = _sel
        mEntry.entryInput(mEntry.bitfield_to_divide)
        Me.entryInput(Me.bitfield_to_divide)
        Return _sel
    End Function

    'read if the DIV_REF_MAN_SEL bits (DivTopStage.DivStage1Buf.DivRefBuf[1:0]) are set to "11"
    Protected Function bitfield_to_mansel()
        ' Any value above 1 counts as manual, so both 3 ("11") and 2 give True, while 0 and 1 give
        ' False.
        If CUShort(DevCommWrapper.GetBitfieldValueBuffer(_manselbf(0))) > 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    'MEANT TO OVERRIDE THIS FUNCTION
    'write _sel to bitfields
    Protected Overridable Sub selection_to_bitfield(ByVal val As Double)
        ' The value is rounded to Int16 and written as a hex string, so 10 is written as "A".
        DevCommWrapper.SetBitfield(_selectionbf(0), Hex(Convert.ToInt16(val)))
    End Sub

    'read divide settings from bitfields
    Public Overrides Sub initializeBFStates(Optional ByVal update As Boolean = False)
        ' The selection is read before the error check and the fill, so both see values for the
        ' selected reference. The base initialisation runs last.
        _sel = bitfield_to_selection()
        error_check(0)
        Update_fill()
        Update_nets_freq()
        MyBase.initializeBFStates(update)
    End Sub


    Protected Overrides Sub associateBitfields()
        linkBitfields({_powerbf, _dividebfs, _selectionbf, _refbf, _manselbf})
    End Sub

    Protected Overrides Sub bitfield_changed_operations(ByVal name As String)
        ' The three checks run the same refresh, so a name found in more than one array refreshes
        ' more than once. The base handler always runs afterwards.
        If _selectionbf.Contains(name) Then
            bitfield_to_selection()
            error_check(0)
            Update_fill()
            Update_nets_freq()
        End If
        If _refbf.Contains(name) Then
            bitfield_to_selection()
            error_check(0)
            Update_fill()
            Update_nets_freq()
        End If
        If _manselbf.Contains(name) Then
            bitfield_to_selection()
            error_check(0)
            Update_fill()
            Update_nets_freq()
        End If
        MyBase.bitfield_changed_operations(name)
    End Sub

End Class
