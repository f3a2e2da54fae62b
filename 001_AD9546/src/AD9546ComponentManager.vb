Namespace Components
    ''' <summary>
    ''' The clock component manager of the AD9546: it builds the AD9546 device model (AD9546ClockViewModel)
    ''' and lets the base class find the evaluation boards whose names are given.
    ''' </summary>
    Public Class AD9546ComponentManager
        Inherits Clock.Components.ClockComponentManager

        Public Sub New(ByVal statusRegisterAddresses As IEnumerable(Of Integer), ByVal ioUpdateBitFieldName As String, ByVal compatPeripheralNames As IEnumerable(Of String))
            MyBase.New(New AD9546ClockViewModel(statusRegisterAddresses, ioUpdateBitFieldName), compatPeripheralNames)
        End Sub
    End Class
End Namespace
