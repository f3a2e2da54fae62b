Imports DortaTor.Memory

Namespace Clock

    ''' <summary>
    ''' A clock device the program talks to: its map, its serial bus tests and its register IO.
    ''' </summary>
    Public Interface IClockDevice
        Inherits Device.Interfaces.IDeviceDescriptor

        ReadOnly Property PartNumber As String
        Property CommTestRegisterAddress As Integer
        Property EngKeyAddress As Integer
        ReadOnly Property BitFields As IEnumerable(Of BitField)
        ReadOnly Property Registers As IEnumerable(Of Register)
        ReadOnly Property Pins As IEnumerable(Of DortaTor.Hardware.Ports.IPinField)

        Function GetRegisters(ByVal field As BitField) As IEnumerable(Of Register)
        Function GetBitFields(ByVal register As Register) As IEnumerable(Of BitField)
        Function DetectSerialProtocol() As Boolean
        Function TestSerialCommunication() As Boolean
        Sub ReadRegister(ByRef Register As DortaTor.Common.IRegister)
        Sub WriteRegister(ByVal Register As DortaTor.Common.IRegister)

    End Interface

End Namespace
