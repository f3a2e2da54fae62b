' Turns the clock controller's register read and write notifications into Read and Write events
' for a single watched register. The constructor takes the controller from the register map view
' model, and because that field is declared WithEvents, assigning it attaches the two handlers at
' the bottom of the class. Each handler compares the address of the register the controller
' reports with the address of the watched register, and raises the matching event with empty
' arguments only when they are equal.
Option Strict On

Namespace Clock
    Public Class ClockRegisterIOWatcher
        Implements Global.DORMELIA.Evaluation.Memory.Register.IRegisterIOWatcher



        ''' <summary>
        ''' Object to listen to Register read/write events
        ''' </summary>
        Public Sub New(ClockRegisterMapViewModel As Global.Clock.Components.ViewModels.RegisterMapViewModel, Register As DortaTor.Memory.Register)
            ' The view model is checked before its Controller is read, so a null view model gives
            ' an ArgumentNullException rather than a NullReferenceException.
            If IsNothing(ClockRegisterMapViewModel) Then Throw New ArgumentNullException("ClockRegisterMapViewModel", "Null value is invalid.")
            _registerMapViewModel = ClockRegisterMapViewModel
            ' Assigning this WithEvents field attaches the RegisterRead and RegisterWrite handlers
            ' to this controller; assigning another controller would detach them from the old one.
            _controller = _registerMapViewModel.Controller

            If IsNothing(Register) Then Throw New ArgumentNullException("Register", "Null value is invalid.")
            _register = Register
        End Sub


#Region "Private Members"
        Dim _registerMapViewModel As Global.Clock.Components.ViewModels.RegisterMapViewModel
        Dim WithEvents _controller As Global.Clock.Components.IClockController
        Dim _register As DortaTor.Memory.Register
#End Region

#Region "Interface Members"
        ''' <summary>
        ''' The Register being watched for input/output
        ''' </summary>
        Public Property Register As DortaTor.Memory.Register Implements Global.DORMELIA.Evaluation.Memory.Register.IRegisterIOWatcher.Register
            Get
                Return _register
            End Get
            Set(value As DortaTor.Memory.Register)
                ' The handlers read _register on every controller event, so a new register set
                ' here is matched from the next event onward.
                _register = value
            End Set
        End Property

        ''' <summary>
        ''' Event raised when the watched Register is Read
        ''' </summary>
        Public Event Read As EventHandler Implements Global.DORMELIA.Evaluation.Memory.Register.IRegisterIOWatcher.Read

        ''' <summary>
        ''' Event raised when the watched Register is Written.  This event is called after the Register has been changed in the software object
        ''' </summary>
        Public Event Write As EventHandler Implements Global.DORMELIA.Evaluation.Memory.Register.IRegisterIOWatcher.Write

        Protected Event Writing As EventHandler
        Protected Event Reading As EventHandler

#End Region

#Region "Event Triggers"
        Protected Overridable Sub OnRead(e As System.EventArgs)
            RaiseEvent Read(Me, e)
        End Sub

        Protected Overridable Sub OnReading(e As System.EventArgs)
            RaiseEvent Reading(Me, e)
        End Sub

        Protected Overridable Sub OnWrite(e As System.EventArgs)
            RaiseEvent Write(Me, e)
        End Sub

        Protected Overridable Sub OnWriting(e As System.EventArgs)
            RaiseEvent Writing(Me, e)
        End Sub
#End Region


        Private Sub _controller_RegisterRead(sender As Object, e As Global.Clock.Components.RegisterEventArgs) Handles _controller.RegisterRead
            ' Registers are matched by Address, not by object identity. For example, if the
            ' controller reports a register at address 0x10 and the watched register is a
            ' different object also at 0x10, Read is still raised.
            If e.Register.Address = _register.Address Then
                OnRead(New System.EventArgs())
            End If
        End Sub

        Private Sub _controller_RegisterWrite(sender As Object, e As Global.Clock.Components.RegisterEventArgs) Handles _controller.RegisterWrite
            ' Write uses the same address comparison as Read, so both events follow the same
            ' matching rule.
            If e.Register.Address = _register.Address Then
                OnWrite(New System.EventArgs())
            End If
        End Sub
    End Class

End Namespace
