' Window that binds three register lists from one view model in its constructor and refreshes
' those views on activation when the engineering-mode flag has changed. It also resizes itself
' whenever the details panel changes height.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports DortaTor.Memory
Imports CommunicationWrapper

Public Class RegisterMapWindow

  ' Variables
  Private rwvm As New RegistersWindowViewModel

  ' Constructor
  Public Sub New()
    InitializeComponent()
    Me.DataContext = rwvm
    lvRegisters.ItemsSource = rwvm.Registers
    lvUpdatedRegisters.ItemsSource = rwvm.UpdatedRegisters
    lvNonDefaultRegs.ItemsSource = rwvm.NonDefaultRegisters
  End Sub

  Private Function CustomerRegisterFilter(ByVal Item As Object) As Boolean
    Dim register = TryCast(Item, DortaTor.Common.IRegister)
    Return register.Address < DevCommWrapper.KeyRegisterAddress
  End Function

  Private Sub RegisterMapWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
    ' Static keeps the last seen mode across activations, so views refresh only when the mode
    ' actually changes.
    Static engMode = DevCommWrapper.ClockEval.isAppInEngMode
    DevCommWrapper.ClockEval.UpdateIsAppInEngMode()
    If engMode <> DevCommWrapper.ClockEval.isAppInEngMode Then
      rwvm.RefreshViews()
      engMode = DevCommWrapper.ClockEval.isAppInEngMode
    End If
  End Sub

  Private Sub RegisterMapWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
  End Sub

  Private Sub RegisterDetialsEx_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles RegisterDetialsEx.SizeChanged
    ' Example: the details panel growing from 80 to 200 makes the window 120 taller.
    Me.Height += (e.NewSize.Height - e.PreviousSize.Height)
  End Sub

End Class
