' Maps a multiplexer's selected input to and from a single device bitfield, and refreshes the
' error state, fill and net frequencies whenever that bitfield is loaded or changes.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class block_mux_prog
    Inherits baseMuxProgrammable

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Me.RenderView(Me.MainCanvas)

    End Sub


    Protected Overrides Function bitfield_to_selection() As Object
        ' Modulo Inputs keeps the index in range; with 4 inputs, a raw value of 5 selects input 1.
        Return CUShort(DevCommWrapper.GetBitfieldValueBuffer(Me._selectionbf(0))) Mod Inputs
    End Function

    'Convert block selection state to the corresponding bitfield value
    Protected Overrides Sub selection_to_bitfield(ByVal value As Integer)

        ' The bitfield is written as hex text.
        DevCommWrapper.SetBitfield(Me._selectionbf(0), Hex(value))

    End Sub

    Public Overrides Sub initializeBFStates(Optional ByVal update As Boolean = False)
        _index = bitfield_to_selection()
        error_check(_index)
        Update_fill()
        Update_nets_freq()
        MyBase.initializeBFStates(update)
    End Sub

    'Update values based on bitfield change 
    Protected Overrides Sub bitfield_changed_operations(ByVal name As String)
        MyBase.bitfield_changed_operations(name)

        If _selectionbf.Contains(name) Then
            ' Reading the index first lets the error check, fill and net update use the new
            ' selection.
            _index = bitfield_to_selection()
            error_check(_index)
            Update_fill()
            Update_nets_freq()
        End If
    End Sub

End Class
