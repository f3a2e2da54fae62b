#Region " Imports "

Imports DortaTor.Common
Imports DortaTor.Memory
Imports Clock.Components
Imports Clock.Components.ViewModels

#End Region ' Imports

Namespace Clock

    ''' <summary>
    ''' Detects the serial protocol of a clock device and verifies the communication with it
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SerialBusTester

        '' Hold a reference to the testing component CM
        Private _ccm As ClockComponentManager = Nothing

        '' Hold a reference to the testing component VM
        Private _cvm As ClockViewModel = Nothing

        '' Hold a reference to the peripheral manager VM
        Private _pvm As PeripheralManagerViewModel = Nothing

        Private _CommunicationVerified As Boolean = False

        Private _ProtocolDetected As Boolean = False

        ' The HSC SPI configuration register
        Private _HscSpiConfigRegister As Register = Nothing


#Region " Events "

        Public Event ProtocolDetectedChanged As EventHandler

        Public Event CommunicationVerifiedChanged As EventHandler

#End Region ' Events


#Region " Constructors "

        ''' <summary>
        ''' Creates a tester using the default I2C addresses and test register
        ''' </summary>
        ''' <param name="ComponentManager"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal ComponentManager As ClockComponentManager)

            ' The default tester probes the eight I2C addresses 0x68 to 0x6F and tests register
            ' 0xFFF. With Nothing bitfields, SPI detection always ends in the Catch of
            ' TestActiveProtocol and returns False.
            Me.New(ComponentManager,
                   New Byte() {&H68, &H69, &H6A, &H6B, &H6C, &H6D, &H6E, &H6F},
                   Nothing, Nothing, Nothing,
                   &HFFF)

        End Sub

        ''' <summary>
        ''' Creates a tester for the given I2C addresses, HSC SPI bitfields and test register
        ''' </summary>
        ''' <param name="ComponentManager"></param>
        ''' <param name="I2C_Addresses"></param>
        ''' <param name="HscSpiLSBFirstBitField"></param>
        ''' <param name="HscSpiSDOActiveBitField"></param>
        ''' <param name="HscSpiInstructLenBitField"></param>
        ''' <param name="TestRegisterAddress"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal ComponentManager As ClockComponentManager,
                       ByVal I2C_Addresses As IEnumerable(Of Byte),
                       ByVal HscSpiLSBFirstBitField As BitField,
                       ByVal HscSpiSDOActiveBitField As BitField,
                       ByVal HscSpiInstructLenBitField As BitField,
                       ByVal TestRegisterAddress As Integer)

            If Not IsNothing(ComponentManager) Then
                _ccm = ComponentManager
                _cvm = _ccm.ClockViewModel
                _pvm = _ccm.PeripheralManagerViewModel
            Else
                Throw New ArgumentNullException("ComponentManager")
            End If

            i2cSlaveAddresses = I2C_Addresses
            ' Me is required because the parameter has the same name as the property.
            Me.TestRegisterAddress = TestRegisterAddress
            hscSpiInstructionLength = HscSpiInstructLenBitField
            hscSpiLsbFirst = HscSpiLSBFirstBitField
            hscSpiSDOActive = HscSpiSDOActiveBitField

            ' Find the register that holds the HSC SPI bitfields
            If _HscSpiConfigRegister Is Nothing Then
                ' Each lookup is guarded because the bitfield may be Nothing or have no slices,
                ' and First throws on an empty sequence. LSB first is tried first, then SDO
                ' active, then instruction length. The first one bound to a Register wins.
                Try
                    _HscSpiConfigRegister = TryCast(hscSpiLsbFirst.Slices.First.TargetBinding.Aggregate, Register)
                Catch ex As Exception
                End Try
            End If

            If _HscSpiConfigRegister Is Nothing Then
                Try
                    _HscSpiConfigRegister = TryCast(hscSpiSDOActive.Slices.First.TargetBinding.Aggregate, Register)
                Catch ex As Exception
                End Try
            End If

            If _HscSpiConfigRegister Is Nothing Then
                Try
                    _HscSpiConfigRegister = TryCast(hscSpiInstructionLength.Slices.First.TargetBinding.Aggregate, Register)
                Catch ex As Exception
                End Try
            End If

            ' Fall back to the first register
            If _HscSpiConfigRegister Is Nothing Then
                ' This can still be Nothing if register 0 is not a Register.
                _HscSpiConfigRegister = TryCast(_cvm.GetRegister(0), Register)
            End If

        End Sub

#End Region ' Constructors


#Region " Properties "

        ''' <summary>
        ''' Provides access to the I2C busses slaves addresses
        ''' </summary>
        Public Property i2cSlaveAddresses As IEnumerable(Of Byte)

        ''' <summary>
        ''' Provides access to the register used by the communication test
        ''' </summary>
        Public Property TestRegisterAddress As Integer

        ''' <summary>
        ''' Provides access to the HSC SPI LSB First bitfield
        ''' </summary>
        Public Property hscSpiLsbFirst As BitField

        ''' <summary>
        ''' Provides access to the HSC SPI SDO Active bitfield
        ''' </summary>
        Public Property hscSpiSDOActive As BitField

        ''' <summary>
        ''' Provides access to the HSC SPI Instruction Length bitfield
        ''' </summary>
        Public Property hscSpiInstructionLength As BitField


#Region " Serial Communication Properties "

        Public Property Protocol() As RegisterProtocolIndicators
            Get
                Return _cvm.ActiveRegisterProtocol
            End Get
            Set(ByVal value As RegisterProtocolIndicators)
                ' A protocol the view model does not offer is ignored without an error.
                If _cvm.RegisterProtocols.Contains(value) Then
                    _cvm.ActiveRegisterProtocol = value
                End If
            End Set
        End Property


        Public Property i2cSlaveAddress() As Byte
            Get
                Return _cvm.I2CProtocol.Settings.I2CAddress
            End Get
            Set(ByVal value As Byte)
                ' And evaluates both operands. If the list is Nothing or I2C is not offered, the
                ' assignment is skipped with no error.
                If Not IsNothing(i2cSlaveAddresses) And _
                        (_cvm.RegisterProtocols).Contains( _
                        RegisterProtocolIndicators.I2C) Then

                    If i2cSlaveAddresses.Contains(value) Then
                        _cvm.I2CProtocol.Settings.I2CAddress = value
                    Else
                        ' For addresses {&H68, &H6A} the message ends "Valid values =
                        ' (0x68,0x6A,)." because Hex pads no digits and each address is followed
                        ' by a comma.
                        Dim Msg As String = "Invalid property value.  Valid values = ("

                        For Each Address As Byte In i2cSlaveAddresses
                            Msg = Msg & "0x" & Hex(Address) & ","
                        Next

                        Msg &= ")."

                        Throw New ArgumentOutOfRangeException("value", Msg)
                    End If
                End If
            End Set
        End Property

#End Region


        ''' <summary>
        ''' Indicates whether the last communication test succeeded
        ''' </summary>
        Public Property CommunicationVerified() As Boolean
            Get
                Return _CommunicationVerified
            End Get
            Private Set(ByVal value As Boolean)
                ' The field is updated before the event is raised, so handlers read the new value.
                ' Nothing is raised when the value is unchanged.
                Dim changed As Boolean = Not (value = _CommunicationVerified)
                _CommunicationVerified = value
                If changed Then
                    OnCommunicationVerifiedChanged(New EventArgs)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Indicates whether the last protocol detection succeeded
        ''' </summary>
        Public Property ProtocolDetected() As Boolean
            Get
                Return _ProtocolDetected
            End Get
            Private Set(ByVal value As Boolean)
                Dim changed As Boolean = Not (value = _ProtocolDetected)
                _ProtocolDetected = value
                If changed Then
                    OnProtocolDetectedChanged(New EventArgs)
                End If
            End Set
        End Property

#End Region ' Properties


#Region " Methods "

        ''' <summary>
        ''' Searches the I2C bus for the device and otherwise uses SPI, then tests the active protocol
        ''' </summary>
        ''' <returns>TRUE if the protocol was detected</returns>
        ''' <remarks></remarks>
        Public Overridable Function DetectProtocol() As Boolean

            ' With no connected hardware, detection fails without any bus traffic.
            If _pvm.IsSelectedHardwareConnected Then
                If Not IsNothing(i2cSlaveAddresses) Then
                    Dim foundAddresses As IEnumerable(Of Byte) = I2CGetDevices(i2cSlaveAddresses)

                    ' An empty list, or no address answering, selects SPI. When several answer,
                    ' the first in list order is used.
                    If foundAddresses.Count > 0 Then
                        _cvm.I2CProtocol.Settings.I2CAddress = foundAddresses.First
                        _cvm.ActiveRegisterProtocol = RegisterProtocolIndicators.I2C
                    Else
                        _cvm.ActiveRegisterProtocol = RegisterProtocolIndicators.Spi
                    End If
                Else
                    _cvm.ActiveRegisterProtocol = RegisterProtocolIndicators.Spi
                End If

                ' Success depends on reading register data over the chosen protocol, not on the
                ' ping alone.
                ProtocolDetected = TestActiveProtocol()
            Else
                ProtocolDetected = False
            End If

            Return ProtocolDetected

        End Function

        ''' <summary>
        ''' Writes and reads back test values on the test register, then restores its original value
        ''' </summary>
        ''' <returns>TRUE if all test values were read back</returns>
        ''' <remarks></remarks>
        Public Overridable Function VerifyCommunication() As Boolean

            ' 0xAA (10101010) and 0x55 (01010101) drive every bit both high and low. 0x01 sets a
            ' single bit.
            Dim testValues As Byte() = New Byte() {&H1, &HAA, &H55}
            Dim originalData As BitVector = New BitVector(8)
            Dim testRegister As Register = New Register("Test Register", TestRegisterAddress, New BitVector(8, 0))
            Dim result As Boolean = True

            If _pvm.IsSelectedHardwareConnected Then
                ' The original value is read before any test write so it can be written back
                ' afterwards.
                _cvm.Controller.ReadRegister(testRegister)
                originalData = testRegister.Data

                For Each testValue As Byte In testValues
                    result = WriteReadTest(testValue)
                    If Not result Then
                        Exit For
                    End If
                Next

                ' Restore the original value
                testRegister.Data = originalData
                ' The restore runs whether the test passed or stopped at the first mismatch.
                _cvm.Controller.WriteRegister(testRegister)

                ' The IO update applies the restored value on controllers that buffer register
                ' writes.
                If _cvm.Controller.HasIOUpdate Then
                    _cvm.Controller.PerformIOUpdate()
                End If
            Else
                result = False
            End If

            CommunicationVerified = result

            Return CommunicationVerified

        End Function

        ''' <summary>
        ''' Returns the addresses that answer on the I2C bus
        ''' </summary>
        ''' <param name="I2CAddresses">The addresses to ping</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function I2CGetDevices(ByVal I2CAddresses As IEnumerable(Of Byte)) As IEnumerable(Of Byte)

            Dim foundAddresses As New List(Of Byte)
            ' The protocol and speed are saved first because the ping loop forces I2C at 100 kbps.
            Dim originalSpeed As DortaTor.Hardware.Protocols.I2C.I2CSpeed = _cvm.I2CProtocol.Settings.I2CSpeed
            Dim originalProtocol As RegisterProtocolIndicators = _cvm.ActiveRegisterProtocol

            _cvm.ActiveRegisterProtocol = RegisterProtocolIndicators.I2C
            _cvm.I2CProtocol.SetSpeed(DortaTor.Hardware.Protocols.I2C.I2CSpeed.Standard_100kbps)

            For Each address As Byte In I2CAddresses
                ' Only a return of 1 counts as an answer; any other value treats the address as
                ' absent.
                If _cvm.I2CProtocol.Ping(address) = 1 Then
                    foundAddresses.Add(address)
                End If
            Next

            ' Restore the original settings
            _cvm.ActiveRegisterProtocol = originalProtocol
            _cvm.I2CProtocol.SetSpeed(originalSpeed)

            ' Results keep the input order, and a duplicated input address that answers appears
            ' twice.
            Return foundAddresses

        End Function

        ''' <summary>
        ''' Writes the test value to the test register and reads it back
        ''' </summary>
        ''' <param name="TestValue"></param>
        ''' <returns>TRUE if the value read back matches</returns>
        ''' <remarks></remarks>
        Protected Overridable Function WriteReadTest(ByVal TestValue As Byte) As Boolean

            ' Each call builds a fresh 8-bit register holding only the test value.
            Dim testRegister As Register = New Register("Test Register", TestRegisterAddress, New BitVector(8, New Byte() {TestValue}))

            _cvm.Controller.WriteRegister(testRegister)

            If _cvm.Controller.HasIOUpdate Then
                _cvm.Controller.PerformIOUpdate()
            End If

            _cvm.Controller.ReadRegister(testRegister)

            Return testRegister.Data = CType(TestValue, BitVector)

        End Function

        ''' <summary>
        ''' The count check runs after each read, so at most 26 registers are read.
        ''' </summary>
        Protected Overridable Function _TestActiveProtocol() As Boolean

            Dim found As Boolean = False
            Dim count As Integer = 0

            For Each reg As IRegister In _cvm.RegisterMap.AllRegisters
                _cvm.Controller.ReadRegister(reg)

                If reg.Data <> CType(0, BitVector) And reg.Data <> CType(255, BitVector) Then
                    found = True
                    Exit For
                End If

                If count = 25 Then
                    Exit For
                End If

                count += 1
            Next

            Return found

        End Function

        ''' <summary>
        ''' Configures the HSC SPI settings when SPI is active, then searches the registers for data
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overridable Function TestActiveProtocol() As Boolean

            Dim numberOfRegisters As UInteger = 25

            Try
                ' Under I2C, no configuration is written and the search runs directly.
                If _cvm.ActiveRegisterProtocol = RegisterProtocolIndicators.Spi Then

                    If _cvm.SpiProtocol.Settings.LsbFirst Then
                        hscSpiLsbFirst.Data = CType(1, BitVector)
                    Else
                        hscSpiLsbFirst.Data = CType(0, BitVector)
                    End If

                    ' A three-wire connection has no separate SDO line, so SDO active is cleared.
                    If _cvm.SpiProtocol.Settings.Connection = DortaTor.Hardware.Protocols.Spi.SpiConnection.ThreeWire Then
                        hscSpiSDOActive.Data = CType(0, BitVector)
                    Else
                        hscSpiSDOActive.Data = CType(1, BitVector)
                    End If

                    ' Mirror the configuration nibbles
                    Dim spiConfig As New BitVector(_HscSpiConfigRegister.Data)

                    ' The lower nibble is made the bit reverse of the upper one, so the byte reads the
                    ' same MSB-first or LSB-first. For example, an upper nibble of 0001 gives 0x18,
                    ' which is 00011000 in both bit orders.
                    spiConfig(3, 0) = spiConfig(7, 4).Reverse()

                    ' This write goes to the register the constructor found for the HSC SPI
                    ' bitfields.
                    _HscSpiConfigRegister.Data = spiConfig
                    _cvm.Controller.WriteRegister(_HscSpiConfigRegister)
                End If

            Catch ex As Exception
                ' Any exception, such as a Nothing bitfield, fails detection without searching.
                Return False
            End Try

            Return Search(numberOfRegisters)

        End Function

        ''' <summary>
        ''' Reads the registers and looks for one holding data other than 0x00 or 0xFF
        ''' </summary>
        ''' <param name="NumberOfRegisters">The number of registers to read</param>
        ''' <returns>TRUE if such a register was found</returns>
        ''' <remarks></remarks>
        Protected Overridable Function Search(ByVal NumberOfRegisters As UInteger) As Boolean

            Dim found As Boolean = False
            Dim count As Integer = 0
            ' With 25, lastIndex is 24, so at most 25 registers are read, or fewer if the map is
            ' shorter.
            Dim lastIndex As Integer = CInt(NumberOfRegisters - 1)

            For Each reg As IRegister In _cvm.RegisterMap.AllRegisters
                _cvm.Controller.ReadRegister(reg)

                ' All-zero and all-one bytes are treated as no answer because an idle data line
                ' reads as one of them. Any other value ends the search with success.
                If reg.Data <> CType(0, BitVector) And reg.Data <> CType(255, BitVector) Then
                    found = True
                    Exit For
                End If

                If count = lastIndex Then
                    Exit For
                End If

                count += 1
            Next

            Return found

        End Function

        ''' <summary>
        ''' Subclasses can override this to react before or instead of raising the event.
        ''' </summary>
        Protected Overridable Sub OnProtocolDetectedChanged(ByVal e As EventArgs)
            RaiseEvent ProtocolDetectedChanged(Me, e)
        End Sub

        Protected Overridable Sub OnCommunicationVerifiedChanged(ByVal e As EventArgs)
            RaiseEvent CommunicationVerifiedChanged(Me, e)
        End Sub

#End Region ' Methods

    End Class

End Namespace
