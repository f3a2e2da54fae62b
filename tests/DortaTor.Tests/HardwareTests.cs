/*
 * Drives a simulated evaluation board through the real hardware stack. PeripheralManager loads its
 * family list from XML and refreshes to find the single connected board. A product from
 * ClockProductFamily then supplies SPI, I2C and GPIO protocols, which are bound to that board's
 * handler factory before any controller is created. The checks write registers and read them back
 * through fresh controllers, drive a pin and read it straight from the board, and confirm that bad
 * settings, unknown products and uncreatable families are refused or skipped. The xUnit "Board"
 * collection keeps these tests from running in parallel with each other on the shared board.
 */
using System;
using System.IO;
using System.Linq;
using DortaTor.Clock.Hardware;
using DortaTor.Clock.Hardware.Imports;
using DortaTor.Clock.Products;
using DortaTor.Common;
using DortaTor.Hardware.Peripheral;
using DortaTor.Hardware.Ports;
using DortaTor.Hardware.Products;
using DortaTor.Hardware.Protocols.Gpio;
using DortaTor.Hardware.Protocols.I2C;
using DortaTor.Hardware.Protocols.Spi;
using DortaTor.Hardware.Registers;
using Xunit;

namespace DortaTor.Tests
{
    /// <summary>Through the peripheral manager to the simulated evaluation board (stubs/adiclockeval).</summary>
    [Collection("Board")]
    public class HardwareTests
    {
        /// <summary>
        /// Reads PeripheralManager.xml from the test output folder. Single() fails unless exactly
        /// one board is connected after the refresh.
        /// </summary>
        private static IPeripheralHardware ConnectBoard()
        {
            var manager = new PeripheralManager(Path.Combine(AppContext.BaseDirectory, "PeripheralManager.xml"));
            manager.RefreshHardware();
            return manager.ConnectedHardware.Single();
        }

        /// <summary>
        /// Single() fails if the product offers zero or several protocols of type T. The cast to
        /// IProtocol is needed because T has no constraint. Attaching the board's handler factory
        /// here is what routes the protocol's traffic to this board.
        /// </summary>
        private static T Protocol<T>(Product product, IPeripheralHardware board)
        {
            var protocol = product.Protocols.OfType<T>().Single();
            ((DortaTor.Hardware.Protocols.IProtocol)protocol).AttachHandler(board.HandlerFactory);
            return protocol;
        }

        [Fact]
        public void PeripheralManager_FindsAndConnectsTheBoard()
        {
            var board = ConnectBoard();
            Assert.True(board.IsConnected);
            Assert.Equal("AD9546 Evaluation Board", board.HardwareInfo.Name);
            Assert.Equal("1_SIM0_SIM00001", board.UniqueID);
        }

        [Fact]
        public void Spi_WritesARegisterThatReadsBack()
        {
            var board = ConnectBoard();
            var product = new ClockProductFamily().CreateProduct("AD9546");
            var spi = Protocol<HscSpiProtocol>(product, board);
            spi.Settings.IsStandardized = true;

            // A separate controller does the read, and its register starts at zero, so 0xA5 can
            // only come back through the read path and not from the written register object.
            spi.CreateRegisterController().Write(new SimpleRegister(0x3FFF, new BitVector(8, 0xA5)));

            Assert.Equal(0xA5, (int)spi.CreateRegisterController().Read(new SimpleRegister(0x3FFF, new BitVector(8))));
        }

        [Fact]
        public void I2C_WritesARegisterThatReadsBack()
        {
            var board = ConnectBoard();
            var i2c = Protocol<HscI2CProtocol>(new ClockProductFamily().CreateProduct("AD9546"), board);
            // The slave address is set before the write so that both the write and the later read
            // target device 0x48, which Ping also reports as present.
            i2c.Settings.I2CAddress = 0x48;

            i2c.CreateRegisterController().Write(new SimpleRegister(0x0102, new BitVector(8, 0x5A)));

            Assert.Equal(1, i2c.Ping(0x48));
            Assert.Equal(0x5A, (int)i2c.CreateRegisterController().Read(new SimpleRegister(0x0102, new BitVector(8))));
        }

        [Fact]
        public void ResetPinGroup_DrivesItsBoardPin()
        {
            var board = (ClockEvalBoard)ConnectBoard();
            var gpio = Protocol<GpioProtocol>(new ClockProductFamily().CreateProduct("AD9546"), board);
            var controller = gpio.CreatePortController();
            // Joined as the clock controller joins them: port changes go to the port controller.
            foreach (var port in gpio.Ports)
            {
                // Without these handlers, changes to the mapped group's ports would never reach
                // the board.
                port.DataChanged += (s, e) => controller.Write((IPort)s);
                port.DirectionChanged += (s, e) => controller.SetDirection((IPort)s);
            }
            var reset = gpio.MappedGroups.Single(g => g.ID == "RESETB");

            // Direction is set before data. The checks read bit 0 of port B's configuration and
            // value directly from the board handle, bypassing the protocol layer.
            reset.Direction = PinDirection.Output;
            reset.Data = 1;
            Assert.Equal(1, RaldarenClockEval.GetPortConfig(board.Handle, RaldarenClockEval.FX2IOPort.PortB) & 1);
            Assert.Equal(1, RaldarenClockEval.GetPortValue(board.Handle, RaldarenClockEval.FX2IOPort.PortB) & 1);
            reset.Data = 0;
            Assert.Equal(0, RaldarenClockEval.GetPortValue(board.Handle, RaldarenClockEval.FX2IOPort.PortB) & 1);
        }

        [Fact]
        public void UnsupportedSettingsAndUnknownProductsAreRefused()
        {
            var spi = Protocol<HscSpiProtocol>(new ClockProductFamily().CreateProduct("AD9546"), ConnectBoard());

            // 2 is an enum value outside what the setter accepts, so it throws instead of storing
            // it. An unknown product name yields null rather than an exception.
            Assert.Throws<ArgumentException>(() => spi.Settings.Connection = (SpiConnection)2);
            Assert.Throws<ArgumentException>(() => new HscI2CSettings().I2CSpeed = (I2CSpeed)2);
            Assert.Null(new ClockProductFamily().CreateProduct("AD0000"));
        }

        [Fact]
        public void PeripheralManager_SkipsAFamilyItCannotCreate()
        {
            // A unique temporary file holds two families: one whose type cannot be resolved and
            // ClockEvalFamily. The file is deleted right after construction, so the constructor
            // must read it at once. Single() proves the bad entry was skipped without aborting the
            // load.
            string path = Path.Combine(Path.GetTempPath(), "pm_" + Guid.NewGuid().ToString("N") + ".xml");
            File.WriteAllText(path, "<P><Families><F Type=\"No.Such.Family, DortaTor.Clock\"/>"
                + "<F Type=\"DortaTor.Clock.Hardware.ClockEvalFamily, DortaTor.Clock\"/></Families></P>");
            var manager = new PeripheralManager(path);
            File.Delete(path);

            Assert.IsType<ClockEvalFamily>(Assert.Single(manager.Families));
        }
    }
}
