Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes

''' <summary>
''' Interaction logic for block_mux_pll2.xaml
''' </summary>
Partial Public Class block_mux_pll2
    Inherits baseMux

    Protected WithEvents _line0 As New Line
    Protected WithEvents _line1 As New Line
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        _net_io_lindex = 1

        ' Add any initialization after the InitializeComponent() call.
        _wipers = {_line0, _line1}

        RenderView(MainCanvas)
    End Sub

#Region " bitfields "
    ''' <summary>
    ''' Any nonzero field reads as True, and Convert.ToInt16(True) gives 1, so the index is only
    ''' ever 0 or 1.
    ''' </summary>
    Protected Overrides Function bitfield_to_selection()
        Return CBool(DevCommWrapper.GetBitfieldValueBuffer(_selectionbf(0)))
    End Function
    Protected Overloads Sub selection_to_bitfield(ByVal selection As Short)
        'parse value for bitfield value
        '0, 1
        DevCommWrapper.SetBitfield(_selectionbf(0), Hex(selection))

    End Sub
    Public Overrides Sub initializeBFStates(Optional update As Boolean = False)

        ' Index is set and checked before the fill and nets are redrawn, so they show the current
        ' selection.
        _index = Convert.ToInt16(bitfield_to_selection)
        error_check(_index) 'check error status for all frequency values
        'force update of mux output and bitfields 
        Update_fill()
        Update_nets_freq()

        MyBase.initializeBFStates(update)

    End Sub
    Protected Overrides Sub bitfield_changed_operations(name As String)
        MyBase.bitfield_changed_operations(name)

        'scan selection to update frequency
        If _selectionbf.Contains(name) Then
            _index = Convert.ToInt16(bitfield_to_selection)
            error_check(_index)
            Update_fill()
            Update_nets_freq()
        End If

    End Sub

#End Region

#Region " interaction "

    ''' <summary>
    ''' Clicking the mux body does nothing; clicks on the two wiper lines go to _base_click.
    ''' </summary>
    Protected Overrides Sub _mux_click()

    End Sub

    Protected Overrides Sub _base_click(sender As Object, e As System.Windows.RoutedEventArgs) Handles _line0.MouseLeftButtonDown, _line1.MouseLeftButtonDown
        MyBase._base_click(sender, e)

    End Sub

#End Region

End Class
