Imports System.Reflection
Imports Clock.Components
Imports Clock.Components.ViewModels
Imports DORMELIA.Evaluation.Clock
Imports DortaTor.Hardware.Protocols.I2C
Imports DortaTor.Hardware.Protocols.Spi
Imports Xunit

''' <summary>
''' 009 (DORMELIA.Evaluation) as DevCommWrapper joins it: a ClockDevice built from the device
''' descriptions, detecting and testing the serial bus of the stand-in board (stubs/adiclockeval).
''' </summary>
<Collection("Board")>
Public Class DormeliaTests

    Private Shared Function Field(name As String, width As Integer, dflt As String) As XElement
        Return <field acronym=<%= name %> bitfieldType="HW" visibility="Public">
                   <width><%= width %></width><enum format="x" default=<%= dflt %>/><access mode="RW"/>
                   <UISettings uiFormat="HEX"><toolTip/></UISettings>
               </field>
    End Function

    Private Shared Function Reg(address As Integer, ParamArray ptrs As XElement()) As XElement
        Return <register acronym=<%= "r" & Hex(address) %>><address><%= "0x" & Hex(address) %></address><width>8</width><%= ptrs %></register>
    End Function

    Private Shared Function Ptr(field As String, width As Integer, regBit As Integer, fieldBit As Integer) As XElement
        Return <fieldPointer mappedToBitfield=<%= field %>><width><%= width %></width>
                   <regStartOffset><%= regBit %></regStartOffset><bitStartOffset><%= fieldBit %></bitStartOffset></fieldPointer>
    End Function

    ' The serial port configuration register 0, a register the board holds data in (0x0C), the IO
    ' update register, and a 12-bit field spread over two registers next to a 1-bit field.
    Private Shared ReadOnly MapXml As XElement =
        <module acronym="T"><module-data>
            <%= Field("serial_port_spi_lsbfirst", 1, "0") %><%= Field("serial_port_spi_4wire", 1, "0") %>
            <%= Field("vendor_id", 8, "0") %><%= Field("serial_port_io_update_reg", 1, "0") %>
            <%= Field("word", 12, "ABC") %><%= Field("flag", 1, "1") %>
            <%= Reg(&H0, Ptr("serial_port_spi_lsbfirst", 1, 6, 0), Ptr("serial_port_spi_4wire", 1, 4, 0)) %>
            <%= Reg(&HC, Ptr("vendor_id", 8, 0, 0)) %>
            <%= Reg(&HF, Ptr("serial_port_io_update_reg", 1, 0, 0)) %>
            <%= Reg(&H101, Ptr("word", 8, 0, 0)) %>
            <%= Reg(&H102, Ptr("word", 4, 0, 8), Ptr("flag", 1, 7, 0)) %>
        </module-data></module>

    ' Made without running its constructor (NewComponentManager).
    Private Class TestComponentManager
        Inherits ClockComponentManager
        Private Sub New()
            MyBase.New(New MapClockViewModel(MapXml, "serial_port_io_update_reg"))
        End Sub
    End Class

    ''' <summary>
    ''' The component manager as 001's AD9546ComponentManager builds it. Its constructor ends by
    ''' starting a WPF DispatcherTimer, which cannot run here, so its initialisation is run up to there.
    ''' </summary>
    Private Shared Function NewComponentManager() As ClockComponentManager
        Dim cm = CType(Blank(Of TestComponentManager)(), ClockComponentManager)
        Try
            GetType(ClockComponentManager).GetMethod("_initialize", BindingFlags.NonPublic Or BindingFlags.Instance).
                Invoke(cm, New Object() {New MapClockViewModel(MapXml, "serial_port_io_update_reg"), New String() {"AD9546 Evaluation Board"}})
        Catch ex As TargetInvocationException When cm.CommandController Is Nothing AndAlso cm.PeripheralManagerViewModel IsNot Nothing
        End Try
        Return cm
    End Function

    ''' <summary>The ClockDevice as DevCommWrapper's shared constructor creates it.</summary>
    Private Shared Function NewDevice(cm As ClockComponentManager, ParamArray i2cAddresses As Byte()) As ClockDevice
        Dim spiInfo As New DORMELIA.Evaluation.Device.HscSpiDeviceInfo()
        spiInfo.LSBFirstBF = cm.ClockViewModel.MemoryMap.BitFieldMap.MapItems.FirstOrDefault(Function(bf) bf.Name = "serial_port_spi_lsbfirst")
        spiInfo.SDOActiveBF = cm.ClockViewModel.MemoryMap.BitFieldMap.MapItems.FirstOrDefault(Function(bf) bf.Name = "serial_port_spi_4wire")
        cm.ClockViewModel.SpiProtocol.Settings.IsStandardized = True
        Dim i2cInfo As New DORMELIA.Evaluation.Device.I2CDeviceInfo(i2cAddresses, DORMELIA.Evaluation.Device.Communication.I2CSpeed.FastMode400kHz)
        Return New ClockDevice(cm, "AD9546", i2cInfo, spiInfo, &H3FFF)
    End Function

    <Fact>
    Public Sub DetectsTheBoardOverI2CAndRestoresTheBusSpeed()
        Dim cm = NewComponentManager()
        Dim dut = NewDevice(cm, &H49, &H48)
        cm.ClockViewModel.I2CProtocol.Settings.I2CSpeed = I2CSpeed.FastMode400kHz

        Assert.True(dut.DetectSerialProtocol())
        Assert.Equal(RegisterProtocolIndicators.I2C, cm.ClockViewModel.ActiveRegisterProtocol)
        Assert.Equal(CByte(&H48), dut.SerialBusTester.i2cSlaveAddress)
        Assert.Equal(CInt(I2CSpeed.FastMode400kHz), cm.ClockViewModel.I2CProtocol.GetSpeed())
    End Sub

    <Fact>
    Public Sub DetectsTheBoardOverSpiAndMirrorsTheSpiConfiguration()
        Dim cm = NewComponentManager()
        Dim dut = NewDevice(cm, &H68)
        Dim spi = cm.ClockViewModel.SpiProtocol.Settings

        spi.Connection = SpiConnection.FourWire
        Assert.True(dut.DetectSerialProtocol())
        Assert.Equal(RegisterProtocolIndicators.Spi, cm.ClockViewModel.ActiveRegisterProtocol)
        Assert.Equal(&H18, CInt(cm.ClockViewModel.GetRegister(0).Data))
        ' Going back to three wires clears SDO active in both nibbles.
        spi.Connection = SpiConnection.ThreeWire
        Assert.True(dut.DetectSerialProtocol())
        Assert.Equal(0, CInt(cm.ClockViewModel.GetRegister(0).Data))
    End Sub

    <Fact>
    Public Sub CommunicationTestPassesOnTheBoardAndFailsWhenTheChipDoesNotAnswer()
        Dim cm = NewComponentManager()
        Dim dut = NewDevice(cm, &H48)
        Assert.True(dut.DetectSerialProtocol())

        Assert.True(dut.TestSerialCommunication())
        cm.ClockViewModel.I2CProtocol.Settings.I2CAddress = &H4B
        Assert.False(dut.TestSerialCommunication())
        Assert.False(dut.SerialBusTester.CommunicationVerified)
    End Sub

    <Fact>
    Public Sub DefaultDataIsBuiltFromTheFieldDefaults()
        Dim cm = NewComponentManager()
        Dim reg = cm.ClockViewModel.GetRegister(&H102)
        cm.ClockViewModel.GetBitField("word").Data = 0

        Assert.Equal(&H80, CInt(reg.Data))
        Assert.Equal(&H8A, CInt(DORMELIA.Evaluation.Common.RegisterExtensions.GetDefaultData(reg)))
        ' The register map's view of a register already off its default says so from the start.
        Assert.False(New Memory.ViewModels.DORMELIARegisterViewModel(reg).IsDataDefault)
    End Sub

End Class
