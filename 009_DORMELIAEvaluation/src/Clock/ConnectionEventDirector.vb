' Relays hardware changes as two events, ConnectionChanged and HardwareChanged. When the operating
' system reports that device nodes changed, the device message hook makes the peripheral manager
' refresh and, when the command allows it, recheck connection status. The peripheral manager's own
' change events are then passed on unchanged, with this object as the sender.
Namespace Clock
    Public Class ConnectionEventDirector

#Region "Events"
        Public Event ConnectionChanged As EventHandler
        Public Event HardwareChanged As EventHandler
#End Region


#Region "Private Members"
        Private WithEvents _pm As Global.Clock.Components.ViewModels.PeripheralManagerViewModel = Nothing
        Private WithEvents _devMsgHook As New Win32.DeviceMessageHook()
#End Region

#Region "Constructors"
        Public Sub New(ComponentManager As Global.Clock.Components.ClockComponentManager)
            _pm = ComponentManager.PeripheralManagerViewModel
        End Sub
#End Region


#Region "Event Handlers"
        Private Sub _devMsgHook_DeviceNodesChanged(sender As Object, e As System.EventArgs) Handles _devMsgHook.DeviceNodesChanged
            _pm.Refresh()
            ' This runs after Refresh, so the status check sees the refreshed device list, and the
            ' CanExecute guard skips it when the command cannot run.
            If _pm.RefreshConnectedStatusCommand.CanExecute(Nothing) Then _pm.RefreshConnectedStatusCommand.Execute(Nothing)
        End Sub

        Private Sub _pm_IsSelectedHardwareConnectedChanged(sender As Object, e As EventArgs) Handles _pm.IsSelectedHardwareConnectedChanged
            OnConnectionChanged(e)
        End Sub

        Private Sub _pm_SelectedHardwareChanged(sender As Object, e As EventArgs) Handles _pm.SelectedHardwareChanged
            ' A change of selected hardware is raised outward as HardwareChanged.
            OnSelectedHardwareChanged(e)
        End Sub
#End Region

#Region "Event Invokers / Triggers"

        Protected Overridable Sub OnConnectionChanged(e As EventArgs)
            RaiseEvent ConnectionChanged(Me, e)
        End Sub

        Protected Overridable Sub OnSelectedHardwareChanged(e As EventArgs)
            RaiseEvent HardwareChanged(Me, e)
        End Sub

#End Region


    End Class

End Namespace
