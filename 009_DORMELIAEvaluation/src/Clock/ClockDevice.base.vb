#Region " Imports "

Imports DortaTor.Common
Imports DortaTor.Memory
Imports Clock.Components.ViewModels
Imports DORMELIA.Evaluation.Clock

#End Region ' Imports

Namespace Clock

    Partial Public Class ClockDevice
        Implements IClockDevice
        Implements Device.Communication.II2CDeviceInfo
        Implements Device.Communication.IHscSpiDeviceInfo


        '' Hold a reference to the testing component CM
        Private _cm As Global.Clock.Components.ClockComponentManager = Nothing

        '' Hold a reference to the testing component VM
        Private _vm As Global.Clock.Components.ViewModels.ClockViewModel = Nothing


        ' Property for the maximum speed this device can run the I2C protocol
        Private _MaxI2CSpeed As DORMELIA.Evaluation.Device.Communication.I2CSpeed = DORMELIA.Evaluation.Device.Communication.I2CSpeed.Standard_100kbps


#Region " Constructors "


        ''' <summary>
        ''' The constructor will initialize the basic information needed to detect and configure the device as required.
        ''' It is the job of the setup wizard to ensure that the user is prompted for the correct data for the device being
        ''' setup in terms of registers, bitfields, addresses, etc...
        ''' For the ClockDevice, the detection protocol is assumed to be I2C and HSCSPI and this is handled by default
        ''' </summary>
        ''' <param name="ComponentManager"></param>
        ''' <param name="PartNumber"></param>
        ''' <param name="I2CInfo"></param>
        ''' <param name="HscSpiInfo"></param>
        ''' <param name="CommTestRegAddr"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal ComponentManager As Global.Clock.Components.ClockComponentManager,
                       ByVal PartNumber As String,
                       ByVal I2CInfo As Device.Communication.II2CDeviceInfo,
                       ByVal HscSpiInfo As Device.Communication.IHscSpiDeviceInfo,
                       ByVal CommTestRegAddr As Integer)

            ' The communication test register address is passed twice, so this overload also uses
            ' it as the engineering key register address. A Nothing I2CInfo or HscSpiInfo throws
            ' NullReferenceException here, before the ComponentManager check runs.
            Me.New(ComponentManager, PartNumber,
                   I2CInfo.SlaveAddresses, I2CInfo.MaxSpeed,
                   HscSpiInfo.LSBFirstBitField, HscSpiInfo.SDOActiveBitField, HscSpiInfo.InstructionLengthBitField,
                   CommTestRegAddr, CommTestRegAddr)

        End Sub

        ''' <summary>
        ''' The constructor will initialize the basic information needed to detect and configure the device as required.
        ''' It is the job of the setup wizard to ensure that the user is prompted for the correct data for the device being
        ''' setup in terms of registers, bitfields, addresses, etc...
        ''' For the ClockDevice, the detection protocol is assumed to be I2C and HSCSPI and this is handled by default
        ''' </summary>
        ''' <param name="ComponentManager"></param>
        ''' <param name="PartNumber"></param>
        ''' <param name="I2CInfo"></param>
        ''' <param name="HscSpiInfo"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal ComponentManager As Global.Clock.Components.ClockComponentManager,
                       ByVal PartNumber As String,
                       ByVal I2CInfo As Device.Communication.II2CDeviceInfo,
                       ByVal HscSpiInfo As Device.Communication.IHscSpiDeviceInfo,
                       ByVal CommTestRegAddr As Integer,
                       ByVal EngKeyRegAddr As Integer)

            ' The I2CInfo and HscSpiInfo members are read while the arguments are built, so a
            ' Nothing value for either throws NullReferenceException before ComponentManager is
            ' checked.
            Me.New(ComponentManager, PartNumber,
                   I2CInfo.SlaveAddresses, I2CInfo.MaxSpeed,
                   HscSpiInfo.LSBFirstBitField, HscSpiInfo.SDOActiveBitField, HscSpiInfo.InstructionLengthBitField,
                   CommTestRegAddr, EngKeyRegAddr)

        End Sub

        ''' <summary>
        ''' The constructor will initialize the basic information needed to detect and configure the device as required.
        ''' It is the job of the setup wizard to ensure that the user is prompted for the correct data for the device being
        ''' setup in terms of registers, bitfields, addresses, etc...
        ''' For the ClockDevice, the detection protocol is assumed to be I2C and HSCSPI and this is handled by default
        ''' </summary>
        ''' <param name="ComponentManager"></param>
        ''' <param name="PartNumber"></param>
        ''' <param name="I2CSlaveAddresses"></param>
        ''' <param name="MaxI2CSpeed"></param>
        ''' <param name="HscSpiLSBFirstBitField"></param>
        ''' <param name="HscSpiSDOActiveBitField"></param>
        ''' <param name="HscSpiInstructLenBitField"></param>
        ''' <param name="CommTestRegAddr"></param>
        ''' <param name="EngKeyRegAddr"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal ComponentManager As Global.Clock.Components.ClockComponentManager,
                       ByVal PartNumber As String,
                       ByVal I2CSlaveAddresses As IEnumerable(Of Byte),
                       ByVal MaxI2CSpeed As Device.Communication.I2CSpeed,
                       ByVal HscSpiLSBFirstBitField As BitField,
                       ByVal HscSpiSDOActiveBitField As BitField,
                       ByVal HscSpiInstructLenBitField As BitField,
                       ByVal CommTestRegAddr As Integer,
                       ByVal EngKeyRegAddr As Integer)

            ' Only ComponentManager is checked; the bitfields, addresses and part number are
            ' stored as given, including Nothing.
            If Not IsNothing(ComponentManager) Then
                _cm = ComponentManager
                ' The view model reference is taken once here. Name, Description, BitFields,
                ' Registers, Pins and the register calls all go through it, so a Nothing view
                ' model only fails when those members are used.
                _vm = _cm.ClockViewModel
                _PartNumber = PartNumber
                _MaxI2CSpeed = MaxI2CSpeed
                _EngKeyRegAddr = EngKeyRegAddr
                _InstructionLengthBitField = HscSpiInstructLenBitField
                _LSBFirstBitField = HscSpiLSBFirstBitField
                _SDOActiveBitField = HscSpiSDOActiveBitField

                ' The tester gets the same bitfield instances stored above, but it holds its own
                ' references. Later assignments to this class's bitfield properties do not reach
                ' the tester. The I2C addresses and test register address are kept only in the
                ' tester.
                _SerialBusTester = New SerialBusTester(_cm, I2CSlaveAddresses, _LSBFirstBitField, _SDOActiveBitField, _InstructionLengthBitField, CommTestRegAddr)

            Else
                Throw New ArgumentNullException("ComponentManager")
            End If


        End Sub


#End Region ' Constructors


        ''' <summary>
        ''' Holds the communication tester
        ''' </summary>
        ''' <remarks></remarks>
        Private _SerialBusTester As Clock.SerialBusTester = Nothing


#Region " ClockDevice Properties "

        ''' <summary>
        ''' Stays empty only until the constructor assigns it, and no setter changes it after that.
        ''' </summary>
        Private _PartNumber As String = ""


        '' Interface required properties

#Region " Interface Required Properties "


        ''' <summary>
        ''' Provides access to the testing components IO Name
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Name() As String Implements Device.Interfaces.IDeviceDescriptor.Name
            Get
                ' Throws NullReferenceException if WrappedProduct or its HardwareInfo is Nothing.
                Return _vm.WrappedProduct.HardwareInfo.Name
            End Get
        End Property

        ''' <summary>
        ''' Provides access to the testing components IO Description
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Description() As String Implements Device.Interfaces.IDeviceDescriptor.Description
            Get
                Return _vm.WrappedProduct.HardwareInfo.Description
            End Get
        End Property

        ''' <summary>
        ''' Provides access to the clocks part number.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property PartNumber() As String Implements IClockDevice.PartNumber
            Get
                Return _PartNumber
            End Get
        End Property

#End Region  ' Interface Properties


#Region " SPI Properties "

        ''' <summary>
        ''' Provides access to the SPI Protocol testers Spi Test Register Address
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property CommTestRegisterAddress() As Integer Implements IClockDevice.CommTestRegisterAddress
            Get
                ' This is the register that VerifyCommunication overwrites with test values and
                ' then restores.
                Return _SerialBusTester.TestRegisterAddress
            End Get
            Set(ByVal value As Integer)
                _SerialBusTester.TestRegisterAddress = value
            End Set
        End Property
#End Region


#Region " ClockDevice Proxy Properties "


        ''' <summary>
        ''' Provides access to the I2C busses slaves addresses
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property SlaveAddresses() As IEnumerable(Of Byte) _
            Implements Device.Communication.II2CDeviceInfo.SlaveAddresses
            Get
                ' Returns the tester's current list, which is Nothing if Nothing was passed in.
                ' Assigning the tester's i2cSlaveAddresses changes what this property returns.
                Return _SerialBusTester.i2cSlaveAddresses
            End Get
        End Property

        ''' <summary>
        ''' Provides access to the maximum I2C bus speed of the device
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property MaxSpeed() As Device.Communication.I2CSpeed _
            Implements Device.Communication.II2CDeviceInfo.MaxSpeed
            Get
                ' Only stored and reported. I2C probing in the tester always runs at
                ' Standard_100kbps, whatever this value is.
                Return _MaxI2CSpeed
            End Get
        End Property


#Region " AnalogController Engineering Key Property "

        ''' <summary>
        ''' The constructor always overwrites this value, so -1 is only seen before construction
        ''' completes.
        ''' </summary>
        Private _EngKeyRegAddr As Integer = -1


        ''' <summary>
        ''' Contains the Engineering Key register (information not usually provided by the dortator datasheet)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EngKeyAddress() As Integer Implements IClockDevice.EngKeyAddress
            Get
                Return _EngKeyRegAddr
            End Get
            Set(ByVal value As Integer)
                ' Only the stored address changes here; no register is read or written.
                _EngKeyRegAddr = value
            End Set
        End Property

#End Region


        ''' <summary>
        ''' Provides access to the communication tester
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property SerialBusTester() As Clock.SerialBusTester
            Get
                Return _SerialBusTester
            End Get
        End Property


#End Region ' ClockDevice Proxy Properties

#End Region ' ClockDevice Properties


#Region " Device Additions "

#Region " Clock Properties "

#Region " Bitfields "

        ' Property for the Instruction Length BitField
        Private _InstructionLengthBitField As BitField = Nothing

        ' Setter / Getter for the Instruction Length BitField
        Property InstructionLengthBitField As BitField Implements DORMELIA.Evaluation.Device.Communication.IHscSpiDeviceInfo.InstructionLengthBitField
            Get
                ' The setter calls Equals on the new value, so assigning Nothing throws
                ' NullReferenceException. Assigning an equal value leaves the field unchanged. The
                ' tester's bitfield is never updated.
                Return _InstructionLengthBitField
            End Get
            Set(ByVal value As BitField)
                ' Check for a bitfield that does not match
                ' NOTE: .Equals(Object) vs. .Equals(BitField) is used to test for differences
                If Not CType(value, Object).Equals(_InstructionLengthBitField) Then
                    ' Check for change in existing bitfield
                    _InstructionLengthBitField = value
                End If
            End Set
        End Property

        ' Property for the LSB First BitField
        Private _LSBFirstBitField As BitField = Nothing

        ' Setter / Getter for the LSB First BitField
        Property LSBFirstBitField As BitField Implements DORMELIA.Evaluation.Device.Communication.IHscSpiDeviceInfo.LSBFirstBitField
            Get
                ' As with InstructionLengthBitField, assigning Nothing throws, and the new value
                ' does not reach the tester's hscSpiLsbFirst.
                Return _LSBFirstBitField
            End Get
            Set(ByVal value As BitField)
                ' Check for a bitfield that does not match
                ' NOTE: .Equals(Object) vs. .Equals(BitField) is used to test for differences
                If Not CType(value, Object).Equals(_LSBFirstBitField) Then
                    ' Check for change in existing bitfield

                    _LSBFirstBitField = value
                End If
            End Set
        End Property

        ' Property for the SDO Active BitField
        Private _SDOActiveBitField As BitField = Nothing

        ' Setter / Getter for the SDO Active BitField
        Property SDOActiveBitField As BitField Implements DORMELIA.Evaluation.Device.Communication.IHscSpiDeviceInfo.SDOActiveBitField
            Get
                ' As with InstructionLengthBitField, assigning Nothing throws, and the new value
                ' does not reach the tester's hscSpiSDOActive.
                Return _SDOActiveBitField
            End Get
            Set(ByVal value As BitField)
                ' Check for a bitfield that does not match
                ' NOTE: .Equals(Object) vs. .Equals(BitField) is used to test for differences
                If Not CType(value, Object).Equals(_SDOActiveBitField) Then
                    ' Check for change in existing bitfield

                    _SDOActiveBitField = value
                End If
            End Set
        End Property


#End Region ' Bitfields

#End Region ' Clock Properties

#End Region ' IO Additions

    End Class

End Namespace
