Imports System.Windows
Imports System.Windows.Controls

Partial Public Class block_mux_prof_int_zd
    Inherits baseMuxProgrammable

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Me.RenderView(Me.MainCanvas)

    End Sub

    ''' <summary>
    ''' A raw value of 3 keeps the current selection. Other raw values map through (1 + raw) mod 2,
    ''' so 0 gives 1, 1 gives 0 and 2 gives 1.
    ''' </summary>
    Protected Overrides Function bitfield_to_selection() As Object

        Dim temp As UShort = DevCommWrapper.GetBitfieldValueBuffer(Me._selectionbf(0))

        If temp = 3 Then
            Return _index       'Common external inputs. Keep dependent on index.
        Else
            Return ((1 + temp) Mod 2) 'Zero delay interal input
        End If

    End Function

    'Convert block selection state to the corresponding bitfield value
    Protected Overrides Sub selection_to_bitfield(ByVal value As Integer)

        Dim tempval As String

        ' This is the inverse of the mapping above: selection 0 writes 1, which reads back as 0,
        ' and any other selection writes 0. Raw 3 is never written here.
        If value = 0 Then
            tempval = Hex(1)
        Else
            tempval = Hex(0)
        End If

        DevCommWrapper.SetBitfield(Me._selectionbf(0), tempval)

    End Sub

    Public Overrides Sub initializeBFStates(Optional ByVal update As Boolean = False)
        ' The selection is read first so the check, colours and nets all use it.
        _index = bitfield_to_selection()

        'Error check
        error_check(_index)

        'Updating graphics
        Update_fill()
        Update_nets_freq()

        MyBase.initializeBFStates(update)
    End Sub

    'Update values based on bitfield change 
    Protected Overrides Sub bitfield_changed_operations(ByVal name As String)
        MyBase.bitfield_changed_operations(name)

        If _selectionbf.Contains(name) Then

            _index = bitfield_to_selection()

            'Error Check
            error_check(_index)

            'Updating graphics
            Update_fill()
            Update_nets_freq()

        End If
    End Sub

End Class
