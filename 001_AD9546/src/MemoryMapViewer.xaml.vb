' Shows the clock view model's register map. Choosing a bit field lists its slices in a second
' list. That list and its label are enabled only while a bit field is selected. The view model
' comes from DevCommWrapper and is the data context for the XAML bindings.
Imports Clock.Components
Imports Clock.Components.ViewModels
Imports DortaTor.Memory
Imports System.Windows.Controls

Public Class MemoryMapViewer
  Private ClockVM As ClockViewModel

  Sub New()
    InitializeComponent()
    ClockVM = DevCommWrapper.GetClockViewModel()
    Me.DataContext = ClockVM
  End Sub

  ''' <summary>
  ''' Sets the starting enabled state, because SelectionChanged has not yet fired when the control
  ''' initializes.
  ''' </summary>
  Private Sub MemoryMapViewer_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
    If lstBitFields.SelectedIndex = -1 Then
      lvBFRegisters.IsEnabled = False
      Label2.IsEnabled = False
    Else
      lvBFRegisters.IsEnabled = True
      Label2.IsEnabled = True
    End If
  End Sub

  Private Sub lstBitFields_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstBitFields.SelectionChanged
    ' SelectedItem is Nothing when the selection is cleared. The slice list is then emptied so
    ' that the previous field's slices are not shown.
    Dim v = CType(lstBitFields.SelectedItem, BitField)
    If v IsNot Nothing Then
      lvBFRegisters.ItemsSource = v.Slices
    Else
      lvBFRegisters.ItemsSource = Nothing
    End If

    If lstBitFields.SelectedIndex = -1 Then
      lvBFRegisters.IsEnabled = False
      Label2.IsEnabled = False
    Else
      lvBFRegisters.IsEnabled = True
      Label2.IsEnabled = True
    End If
  End Sub
End Class
