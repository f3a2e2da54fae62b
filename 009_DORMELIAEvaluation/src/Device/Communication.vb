Imports DortaTor.Memory

Namespace Device.Communication

    ''' <summary>
    ''' The fastest I2C bus speed a device supports.
    ''' </summary>
    Public Enum I2CSpeed
        Standard_100kbps = 0
        FastMode400kHz = 1
    End Enum

    ''' <summary>
    ''' The I2C side of a device description: the slave addresses it may answer on and its maximum speed.
    ''' </summary>
    Public Interface II2CDeviceInfo
        ReadOnly Property SlaveAddresses As IEnumerable(Of Byte)
        ReadOnly Property MaxSpeed As I2CSpeed
    End Interface

    ''' <summary>
    ''' The HSC SPI side of a device description: the bit fields of its SPI configuration register.
    ''' </summary>
    Public Interface IHscSpiDeviceInfo
        Property LSBFirstBitField As BitField
        Property SDOActiveBitField As BitField
        Property InstructionLengthBitField As BitField
    End Interface

End Namespace

Namespace Device.Interfaces

    ''' <summary>
    ''' Names and describes a device.
    ''' </summary>
    Public Interface IDeviceDescriptor
        ReadOnly Property Name As String
        ReadOnly Property Description As String
    End Interface

End Namespace
