' A combo box bound to one bit field. SetSource wraps the field in a BitFieldViewModel used as the
' selector's data context, and watches each register that the field's slices target. When that
' field is reported changed, the selection is reset from the view model's data. When the user
' picks an item, its value is written back and raised as Selection. SetSource must run before
' either handler, since both read _sourceBf.
Imports System.Windows.Controls
Imports DortaTor.Memory.Wpf.Converters
Imports DortaTor.Memory.Wpf
Imports DortaTor.Memory.Wpf.ViewModels
Imports DortaTor.Memory.Wpf.Interfaces
Imports DortaTor.Memory

Public Class block_enum
    Inherits baseBlock

    Dim _vm As BitFieldViewModel
    Dim _sourceBf As BitFieldContainer
    Public Sub SetSource(ByRef bf As BitFieldContainer)
        _sourceBf = bf
        _vm = New BitFieldViewModel(bf.BitField)
        selector.DataContext = _vm
        _ViewModelEventManager = New ViewModelEvent(DevCommWrapper.GetClockViewModel())
        _ViewModelEventManager.BitFieldEventsEnabled = False
        linkedBitfieldNames = {_sourceBf.UniqueName}

        ' Collects the aggregate register behind each slice, so a field spread over several
        ' registers is watched in all of them.
        Dim list As New List(Of Register)
        For Each slice As BitSlice In bf.BitField.Slices
            list.Add(slice.TargetBinding.Aggregate)
        Next

        _ViewModelEventManager.regs = list.ToArray

        _ViewModelEventManager.RegisterUpdatedEventsEnabled = True

    End Sub

    Protected Overrides Sub bitfield_changed_operations(name As String)
        If name = _sourceBf.UniqueName Then
            selector.SelectedItem = _vm.Data
        End If
    End Sub

    Public Event Selection(value As UInt16)
    Private Sub selector_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim val As DortaTor.Memory.BitFields.EnumUISettingsItem = CType(DirectCast(sender, ComboBox).SelectedItem, DortaTor.Memory.BitFields.EnumUISettingsItem)
        ' Hex turns the numeric value into a hexadecimal string, so 10 is written as "A".
        _sourceBf.SetBitFieldValue(Hex(val.Value))
        RaiseEvent Selection(val.Value)
    End Sub

End Class
