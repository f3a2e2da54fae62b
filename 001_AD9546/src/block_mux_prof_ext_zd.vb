Imports System.Windows
Imports System.Windows.Controls

Partial Public Class block_mux_prof_ext_zd
    Inherits baseMuxProgrammable

    ''' <summary>
    ''' Holds the low bit of the last raw value other than 3, and is written back when selection 1
    ''' is chosen.
    ''' </summary>
    Private _hitless As UShort = 0

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Me.RenderView(Me.MainCanvas)

    End Sub

    Protected Overrides Function bitfield_to_selection() As Object

        Dim temp As UShort = DevCommWrapper.GetBitfieldValueBuffer(Me._selectionbf(0))

        ' Raw 3 is selection 0. Raw 0, 1 and 2 are all selection 1, and their low bit is kept in
        ' _hitless so a later write restores 0 or 1.
        If temp = 3 Then
            Return 0       'Zero delay input
        Else
            'Performing hitless switching. Keep current state based on previous selection.
            _hitless = temp Mod 2
            Return 1
        End If

    End Function

    'Convert block selection state to the corresponding bitfield value
    Protected Overrides Sub selection_to_bitfield(ByVal value As Integer)

        Dim tempval As String

        If value = 0 Then
            tempval = Hex(3)
        Else
            ' Raw 2 is stored as _hitless 0, so it is written back as 0, not 2. Before any such
            ' read this writes 0.
            tempval = Hex(_hitless)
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
