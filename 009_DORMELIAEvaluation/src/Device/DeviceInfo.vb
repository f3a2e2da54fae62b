Imports DortaTor.Memory

Namespace Device

    ''' <summary>
    ''' Describes the I2C slave addresses and the maximum I2C speed of a device.
    ''' </summary>
    Public Class I2CDeviceInfo
        Implements Communication.II2CDeviceInfo

        Public Sub New(ByVal SlaveAddresses As IEnumerable(Of Byte), ByVal MaxSpeed As Communication.I2CSpeed)
            _SlaveAddresses = SlaveAddresses
            _MaxSpeed = MaxSpeed
        End Sub

        Public ReadOnly Property SlaveAddresses As IEnumerable(Of Byte) Implements Communication.II2CDeviceInfo.SlaveAddresses

        Public ReadOnly Property MaxSpeed As Communication.I2CSpeed Implements Communication.II2CDeviceInfo.MaxSpeed

    End Class

    ''' <summary>
    ''' Names the bit fields of a device's HSC SPI configuration register. LSBFirstBF and SDOActiveBF
    ''' are other names of LSBFirstBitField and SDOActiveBitField.
    ''' </summary>
    Public Class HscSpiDeviceInfo
        Implements Communication.IHscSpiDeviceInfo

        Public Property LSBFirstBitField As BitField Implements Communication.IHscSpiDeviceInfo.LSBFirstBitField

        Public Property SDOActiveBitField As BitField Implements Communication.IHscSpiDeviceInfo.SDOActiveBitField

        Public Property InstructionLengthBitField As BitField Implements Communication.IHscSpiDeviceInfo.InstructionLengthBitField

        Public Property LSBFirstBF As BitField
            Get
                Return LSBFirstBitField
            End Get
            Set(ByVal value As BitField)
                LSBFirstBitField = value
            End Set
        End Property

        Public Property SDOActiveBF As BitField
            Get
                Return SDOActiveBitField
            End Get
            Set(ByVal value As BitField)
                SDOActiveBitField = value
            End Set
        End Property

    End Class

End Namespace
