' Exposes a clock component manager's connected peripherals to a hardware-selection view by
' reading them from the manager's peripheral manager view model, and nests a notifying item that
' reports a peripheral's name.
Imports Clock.Components 'ClockComponentManager

Public Class SelectHardwareViewModel

    Sub New(clockComponentMan As Clock.Components.ClockComponentManager, product As String)
        _cm = clockComponentMan
        ' The constructor must set _pmvm because ConnectedPeripherals reads through it, and
        ' assigning this WithEvents field also attaches the PropertyChanged handler.
        _pmvm = _cm.PeripheralManagerViewModel
    End Sub

    Private WithEvents _pmvm As Clock.Components.ViewModels.PeripheralManagerViewModel
    Private _cm As Clock.Components.ClockComponentManager

#Region "Properties"
    '-------------------------Properties-------------------------------------------------
    Public Property ConnectedPeripherals As ObjectModel.ObservableCollection(Of Clock.Components.ViewModels.PeripheralViewModel)
        Get
            ' Returns the peripheral manager view model's collection, so bindings observe that
            ' object rather than one owned here.
            Return _pmvm.ConnectedPeripherals
        End Get
        Private Set(ByVal s As ObjectModel.ObservableCollection(Of Clock.Components.ViewModels.PeripheralViewModel))

        End Set
    End Property


    Private Sub _pmvm_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _pmvm.PropertyChanged

    End Sub

#End Region


    Public Class HardwareItem
        Implements System.ComponentModel.INotifyPropertyChanged

        Private _peripheralViewModel As Clock.Components.ViewModels.PeripheralViewModel

        Public Property Name As String
            Get
                ' The name is read from the wrapped peripheral view model on each get, not stored.
                Return _peripheralViewModel.Name
            End Get
            Set(ByVal value As String)

            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Overridable Sub OnPropertyChanged(ByVal PropertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
        End Sub

    End Class

End Class
