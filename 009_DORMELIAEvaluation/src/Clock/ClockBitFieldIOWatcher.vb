Option Strict On

Namespace Clock
    Public Class ClockBitFieldIOWatcher
        Implements Global.DORMELIA.Evaluation.Memory.BitField.IBitFieldIOWatcher


        ''' <summary>
        ''' Object to listen to Bit Field read/write events
        ''' </summary>
        ''' <param name="ClockViewModel">Clock's viewmodel.  This is needed as it holds the active component
        ''' </param>
        ''' <remarks>The intent is to provide the other modules / objects the generalized event notification
        ''' and to keep the clash of DORMELIA terminology with Clock terminology a problem inside only whoever exposes the DORMELIA model to the hardware
        ''' </remarks>
        Public Sub New(ClockViewModel As Global.Clock.Components.ViewModels.ClockViewModel, BitField As DortaTor.Memory.BitField)
            ' The controller is taken from the view model, so a Nothing view model must be
            ' rejected before it is used.
            If IsNothing(ClockViewModel) Then Throw New ArgumentNullException("ClockViewModel", "Null value is invalid.")
            If IsNothing(BitField) Then Throw New ArgumentNullException("BitField", "Null value is invalid.")

            Try
                ' The registers holding this bit field are resolved once here. If the field spans
                ' several registers, a read or write of any one of them raises the event.
                _containingRegisters = New DortaTor.Memory.Enumerables.MapComponentContextEnumerable(Of DortaTor.Memory.Register)(BitField)
            Catch ex As Exception
                ' Any failure here surfaces as ApplicationException, with the original error kept
                ' as InnerException.
                Throw New ApplicationException("[ClockBitFieldWatcher.New()] Unable to get the list of containing registers.", ex)
            End Try


            _vm = ClockViewModel
            ' Assigning the WithEvents field hooks the RegisterRead and RegisterWrite handlers.
            ' _containingRegisters is already set by then, and the handlers depend on it.
            _controller = _vm.Controller
            _bitField = BitField
        End Sub


#Region "Private Members"
        Dim _vm As Global.Clock.Components.ViewModels.ClockViewModel
        Dim WithEvents _controller As Global.Clock.Components.IClockController
        Dim _containingRegisters As IEnumerable(Of DortaTor.Common.IRegister)
        Dim _bitField As DortaTor.Memory.BitField
#End Region

#Region "Interface Members"
        ''' <summary>
        ''' The Bit Field being watched for input/output
        ''' </summary>
        Public Property BitField As DortaTor.Memory.BitField Implements Global.DORMELIA.Evaluation.Memory.BitField.IBitFieldIOWatcher.BitField
            Get
                ' The setter ignores its value, so the watched bit field stays the one given to
                ' the constructor.
                Return _bitField
            End Get
            Set(value As DortaTor.Memory.BitField)
                'Do Nothing
            End Set
        End Property

        ''' <summary>
        ''' Event raised when the watched Bit Field is Read
        ''' </summary>
        Public Event Read As EventHandler Implements Global.DORMELIA.Evaluation.Memory.BitField.IBitFieldIOWatcher.Read

        ''' <summary>
        ''' Event raised when the watched Bit Field is Written.  This event is called after the Bit Field has been changed in the software object
        ''' </summary>
        Public Event Write As EventHandler Implements Global.DORMELIA.Evaluation.Memory.BitField.IBitFieldIOWatcher.Write

        Protected Event Writing As EventHandler
        Protected Event Reading As EventHandler

#End Region

#Region "Event Triggers"
        Protected Overridable Sub OnWrite(e As System.EventArgs)
            RaiseEvent Write(Me, e)
        End Sub

        Protected Overridable Sub OnRead(e As System.EventArgs)
            RaiseEvent Read(Me, e)
        End Sub

        Protected Overridable Sub OnWriting(e As System.EventArgs)
            RaiseEvent Writing(Me, e)
        End Sub

        Protected Overridable Sub OnReading(e As System.EventArgs)
            RaiseEvent Reading(Me, e)
        End Sub
#End Region


        Private Sub _controller_RegisterRead(sender As Object, e As Global.Clock.Components.RegisterEventArgs) Handles _controller.RegisterRead
            ' Enumerable.Contains uses the default equality of the register objects. The event
            ' carries no data, so listeners read the bit field themselves.
            If _containingRegisters.Contains(e.Register) Then
                OnRead(New System.EventArgs())
            End If
        End Sub

        Private Sub _controller_RegisterWrite(sender As Object, e As Global.Clock.Components.RegisterEventArgs) Handles _controller.RegisterWrite
            If _containingRegisters.Contains(e.Register) Then
                OnWrite(New System.EventArgs())
            End If
        End Sub

    End Class

End Namespace
