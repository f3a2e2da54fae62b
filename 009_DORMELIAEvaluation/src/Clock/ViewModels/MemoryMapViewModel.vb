' Wraps each register of a clock register map in a view model and keeps two filtered lists in step
' with it: registers whose data differs from the board, and registers whose data is not at its
' default. The constructor builds the view models, seeds both lists and subscribes to every
' register's DataChanged event, which re-resolves a register's membership in both lists. The
' controller's RegisterRead and RegisterWrite events copy a register's Data into HardwareData, so
' the register leaves the updated list once it is in sync. Reset resets every register view model
' while IsResetting is True.
Imports System.Collections.ObjectModel
Imports DORMELIA.Evaluation.Clock.Memory.ViewModels
Imports Clock.Components.ViewModels
Imports DortaTor.Memory
Imports DortaTor.Memory.Maps
Imports DortaTor.Memory.Wpf.ViewModels
Imports Clock.Components
Imports DortaTor.Common
Imports Microsoft.Practices.Prism.Events

Namespace Clock.ViewModels

    Public Class MemoryMapViewModel
        Inherits MapComponentViewModelBase

#Region "Private Data"
        ''' <summary>
        ''' One view model per map item, in map order; the other two collections hold subsets of
        ''' these same instances.
        ''' </summary>
        Private _Registers As New ObservableCollection(Of DORMELIARegisterViewModel)
        Private _UpdatedRegisters As New ObservableCollection(Of DORMELIARegisterViewModel)
        Private _NonDefaultRegisters As New ObservableCollection(Of DORMELIARegisterViewModel)
#End Region

#Region "Public Properties"
        Public Property Registers As ObservableCollection(Of DORMELIARegisterViewModel)
            Get
                Return _Registers
            End Get
            Private Set(value As ObservableCollection(Of DORMELIARegisterViewModel))
                _Registers = value
                NotifyPropertyChanged("Registers")
            End Set
        End Property

        Public Property UpdatedRegisters As ObservableCollection(Of DORMELIARegisterViewModel)
            Get
                Return _UpdatedRegisters
            End Get
            Private Set(value As ObservableCollection(Of DORMELIARegisterViewModel))
                _UpdatedRegisters = value
                NotifyPropertyChanged("UpdatedRegisters")
            End Set
        End Property

        Public Property NonDefaultRegisters As ObservableCollection(Of DORMELIARegisterViewModel)
            Get
                Return _NonDefaultRegisters
            End Get
            Private Set(value As ObservableCollection(Of DORMELIARegisterViewModel))
                _NonDefaultRegisters = value
                NotifyPropertyChanged("NonDefaultRegisters")
            End Set
        End Property

        ''' <summary>
        ''' Declared WithEvents so the Handles clauses attach once it is assigned at the end of the
        ''' constructor; controller events raised before that are not handled.
        ''' </summary>
        Private WithEvents _Controller As IClockController
        Private _eventAggregator As EventAggregator
        Private _isResetting As Boolean = False
        Public Property IsResetting As Boolean
            Get
                Return _isResetting
            End Get
            Private Set(ByVal value As Boolean)
                _isResetting = value
                NotifyPropertyChanged("IsResetting")
            End Set
        End Property
#End Region

        Public Sub New(ByVal RegisterMap As GenericMap(Of DortaTor.Memory.Register), ByVal eventAggregator As IEventAggregator, ByVal controller As IClockController)
            MyBase.New(RegisterMap, eventAggregator)
            ' Each register is checked at creation, so registers that already differ from the
            ' hardware or from their defaults show up in the lists right away.
            For Each r As DortaTor.Memory.Register In RegisterMap.MapItems
                Dim vm As New DORMELIARegisterViewModel(r, MyBase.EventAggregator)
                _Registers.Add(vm)
                If Not vm.IsDataEqual Then
                    _UpdatedRegisters.Add(vm)
                End If
                If vm.IsDataDefault = False Then
                    _NonDefaultRegisters.Add(vm)
                End If
                ' The handler is attached to the model register, not the view model, so the sender
                ' is resolved back to its view model by address.
                AddHandler r.DataChanged, AddressOf _RegisterViewModel_DataChanged
            Next

            _Controller = controller

        End Sub

        Public Sub New(ByVal cvm As ClockViewModel)
            ' This overload creates its own EventAggregator for the base class and keeps a
            ' reference to it in _eventAggregator.
            Me.New(cvm.MemoryMap.RegisterMap, New EventAggregator, cvm.Controller)
            _eventAggregator = Me.EventAggregator
        End Sub

        Public Sub Reset()
            ' IsResetting is True for the whole loop and raises a property change on both edges.
            IsResetting = True
            For Each rvm As DORMELIARegisterViewModel In _Registers
                rvm.Reset()
            Next
            IsResetting = False
        End Sub

#Region "Update Register Maps"

        ''' <summary>
        ''' Membership follows IsDataEqual. For example, if Data is 0x05 and HardwareData is 0x05
        ''' the register is removed; if Data becomes 0x07 it is added.
        ''' </summary>
        Private Sub _ResolveUpdatedRegister(ByVal rvm As DORMELIARegisterViewModel)
            If rvm.IsDataEqual Then
                _RemoveFromUpdatedRegisters(rvm)
                Exit Sub
            End If

            _AddToUpdatedRegisters(rvm)
        End Sub

        Private Sub _TransitionData(ByVal rvm As DORMELIARegisterViewModel)
            ' Nothing arrives when no view model matches the register's address, and it is
            ' ignored.
            If Not IsNothing(rvm) Then
                ' After a read or write the board and the view model hold the same value, so
                ' copying Data marks the register as in sync before it is re-resolved.
                rvm.HardwareData = rvm.Data
                _ResolveUpdatedRegister(rvm)
            End If
        End Sub

#Region "Update Collection of Registers that are different than the Board's"

        Private Sub _RemoveFromUpdatedRegisters(ByVal rvm As DORMELIARegisterViewModel)
            If _UpdatedRegisters.Contains(rvm) Then
                'As of .NET 3.5 SP1, there is a bug in WPF that disables the binding
                'if the collection changes to empty (Count = 0) and it was previously empty.
                'Workaround is to Clear() the collection.
                If _UpdatedRegisters.Count = 1 Then
                    _UpdatedRegisters.Clear()
                Else
                    _UpdatedRegisters.Remove(rvm)
                End If
            End If
        End Sub

        Private Sub _AddToUpdatedRegisters(ByVal rvm As DORMELIARegisterViewModel)
            ' The Contains checks keep each view model in the list at most once, however many
            ' change events arrive.
            If Not _UpdatedRegisters.Contains(rvm) Then
                _UpdatedRegisters.Add(rvm)
            End If
        End Sub

#End Region

#Region "Update Collection of NonDefault Registers"

        ''' <summary>
        ''' Works like the updated-register resolution but keys on IsDataDefault, and removes items
        ''' with a plain Remove.
        ''' </summary>
        Private Sub _ResolveNonDefaultRegister(ByVal rvm As DORMELIARegisterViewModel)
            If rvm.IsDataDefault Then
                _RemoveFromNonDefaultRegisters(rvm)
                Exit Sub
            End If

            _AddToNonDefaultRegisters(rvm)
        End Sub

        Private Sub _RemoveFromNonDefaultRegisters(ByVal rvm As DORMELIARegisterViewModel)
            If _NonDefaultRegisters.Contains(rvm) Then
                _NonDefaultRegisters.Remove(rvm)
            End If
        End Sub

        Private Sub _AddToNonDefaultRegisters(ByVal rvm As DORMELIARegisterViewModel)
            If Not _NonDefaultRegisters.Contains(rvm) Then
                _NonDefaultRegisters.Add(rvm)
            End If
        End Sub

#End Region

        Private Function _GetRegisterViewModel(ByVal register As IRegister) As DORMELIARegisterViewModel
            Dim rvm As DORMELIARegisterViewModel = Nothing
            If TypeOf (register) Is DORMELIARegisterViewModel Then
                rvm = CType(register, DORMELIARegisterViewModel)
            Else
                ' SingleOrDefault gives Nothing when no view model has this address and throws if
                ' more than one does.
                rvm = (From r In _Registers Where r.Address = register.Address Select r).SingleOrDefault
            End If
            Return rvm
        End Function

        Private Sub _RegisterViewModel_DataChanged(ByVal sender As Object, ByVal e As System.EventArgs)
            ' A single data change can move the register into or out of both filtered lists.
            Dim rvm = _GetRegisterViewModel(sender)
            _ResolveUpdatedRegister(rvm)
            _ResolveNonDefaultRegister(rvm)
        End Sub

        Private Sub _Controller_RegisterRead(ByVal sender As Object, ByVal e As Global.Clock.Components.RegisterEventArgs) Handles _Controller.RegisterRead
            _TransitionData(_GetRegisterViewModel(e.Register))
        End Sub

        ''' <summary>
        ''' A write is handled the same way as a read, because either one leaves the hardware
        ''' matching the view model's data.
        ''' </summary>
        Private Sub _Controller_RegisterWrite(ByVal sender As Object, ByVal e As Global.Clock.Components.RegisterEventArgs) Handles _Controller.RegisterWrite
            _TransitionData(_GetRegisterViewModel(e.Register))
        End Sub

#End Region

    End Class

End Namespace
