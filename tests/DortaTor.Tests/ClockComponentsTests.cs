/*
 * Tests Clock.Components against a connected evaluation board, with one small register map written
 * inline as XML. Most tests call Connect first, which finds the board through the peripheral
 * manager and attaches its handlers to a fresh view model. Each test then works through the view
 * model's controller and checks the result on the board with the Board helper. The last two tests
 * need no board: one swaps in a mock register controller, and the other only reads the view
 * model's group data.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Clock.Components;
using Clock.Components.ViewModels;
using DortaTor.Clock.Hardware;
using DortaTor.Clock.Hardware.Imports;
using DortaTor.Common;
using DortaTor.Hardware.Peripheral;
using DortaTor.Hardware.Registers;
using Xunit;

namespace DortaTor.Tests
{
    /// <summary>
    /// Clock.Components on the simulated board. ClockComponentManager cannot be built here (its
    /// CommandController needs WPF's DispatcherTimer), so its joining steps are taken in its order.
    /// </summary>
    [Collection("Board")]
    public class ClockComponentsTests
    {
        /// <summary>
        /// Builds a bit-field element named n that is w bits wide.
        /// </summary>
        private static string F(string n, int w) => $"<field acronym='{n}' bitfieldType='HW'><width>{w}</width><enum format='x' default='0'/><access/><UISettings uiFormat='X'><toolTip/></UISettings></field>";
        /// <summary>
        /// Builds a register at hex address a whose one field pointer maps all w bits of field f,
        /// starting at offset 0 on both sides.
        /// </summary>
        private static string R(string n, string a, int w, string f) => $"<register acronym='{n}'><address>{a}</address><width>{w}</width><fieldPointer mappedToBitfield='{f}'><width>{w}</width><regStartOffset>0</regStartOffset><bitStartOffset>0</bitStartOffset></fieldPointer></register>";
        /// <summary>
        /// Gives one field per register and one group, PLL_A, that holds only CFG. STAT_R's address
        /// 0x3001 is the address the status polling test reads.
        /// </summary>
        private static readonly string Map = "<module acronym='T'><module-data>" + F("ioupdate_reg", 1) + F("CFG", 8) + F("STAT", 8) + F("WIDE", 16)
            + R("IO", "000F", 1, "ioupdate_reg") + R("CFG_R", "0200", 8, "CFG") + R("STAT_R", "3001", 8, "STAT") + R("WIDE_R", "0210", 16, "WIDE")
            + "<functionalGroup acronym='PLL_A'><groupBitfield acronym='CFG'/></functionalGroup></module-data></module>";

        private class TestClockViewModel : ClockViewModel
        {
            /// <summary>
            /// The map reaches the view model as a UTF-8 stream, and 0x3001 is passed in the
            /// address list.
            /// </summary>
            public TestClockViewModel() : base("AD9546", new MemoryStream(Encoding.UTF8.GetBytes(Map)), null, new[] { 0x3001 }) { }
        }

        /// <summary>
        /// Set by Connect and shared by the tests; the xUnit collection keeps these tests from
        /// running in parallel with others in "Board".
        /// </summary>
        private static IPeripheralHardware _board;

        /// <summary>As ClockComponentManager: refresh and commit the board, then attach its handlers.</summary>
        private static ClockViewModel Connect()
        {
            var pmvm = new PeripheralManagerViewModel(new PeripheralManager(Path.Combine(AppContext.BaseDirectory, "PeripheralManager.xml")), new[] { "AD9546 Evaluation Board" });
            pmvm.Refresh();
            pmvm.ValidateProperties();
            // Fails the test early when no board was found.
            Assert.Equal("Connected", pmvm.Status);
            _board = pmvm.SelectedHardware;
            var cvm = new TestClockViewModel();
            cvm.SpiProtocol.Settings.IsStandardized = true;
            cvm.AttachHandlers(_board.HandlerFactory);
            return cvm;
        }

        /// <summary>
        /// Writes an 8-bit value when write is given, then always reads the address back; for
        /// example, Board(cvm, 0x0200, 0x3C) returns 0x3C.
        /// </summary>
        private static int Board(ClockViewModel cvm, int address, int? write = null)
        {
            var spi = cvm.SpiProtocol.CreateRegisterController();
            if (write != null) spi.Write(new SimpleRegister(address, new BitVector(8, write.Value)));
            return (int)spi.Read(new SimpleRegister(address, new BitVector(8)));
        }

        [Fact]
        public void Controller_WritesAndReadsBitFieldsOnTheBoard()
        {
            var cvm = Connect();
            var cfg = cvm.GetBitField("CFG");
            cfg.Data = 0xA7;
            cvm.Controller.WriteBitField(cfg);
            Assert.Equal(0xA7, Board(cvm, 0x0200));
            // A register that has been written is no longer in the pending list.
            Assert.Empty(cvm.RegisterMap.UpdatedRegisters);

            // Changes the board behind the map, so the 0x3C must come from ReadBitField.
            Board(cvm, 0x0200, 0x3C);
            cvm.Controller.ReadBitField(cfg);
            Assert.Equal(0x3C, (int)cfg.Data);
        }

        [Fact]
        public void IOUpdate_IsWrittenToTheBoardAfterWritesAndClearedInMemory()
        {
            var cvm = Connect();
            // Clears the register first, so a 1 read afterwards can only come from the write of
            // CFG_R.
            Board(cvm, 0x000F, 0);
            cvm.Controller.WriteRegister(cvm.GetRegister("CFG_R"));
            Assert.Equal(1, Board(cvm, 0x000F));
            Assert.Equal(0, (int)cvm.GetBitField("ioupdate_reg").Data);
        }

        [Fact]
        public void ResetAndSync_PulseTheirBoardPinsLowThenHigh()
        {
            var cvm = Connect();
            var seen = new List<int>();
            foreach (var pin in cvm.GpioProtocol.PinGroups.Where(g => g.ID == "RESETB" || g.ID == "SYNCB"))
            {
                // Set before subscribing, so this setup is not recorded.
                pin.Data = 1;
                pin.DataChanged += (s, e) => seen.Add(RaldarenClockEval.GetPortValue(((ClockEvalBoard)_board).Handle, RaldarenClockEval.FX2IOPort.PortB) & 3);
            }
            cvm.Controller.Reset();
            cvm.Controller.Sync();
            // Bits 0 and 1 of port B: reset gives 2 then 3 (bit 0 low, then high), and sync gives
            // 1 then 3 (bit 1 low, then high).
            Assert.Equal(new[] { 2, 3, 1, 3 }, seen);
        }

        [Fact]
        public void StatusPolling_ReadsStatusRegistersOnlyWhileABoardIsAttached()
        {
            var cvm = Connect();
            var poll = cvm.RegisterMap.ReadStatusRegistersCommand;
            // Written before the handlers are removed; the poll after reattaching must bring it
            // into the map.
            Board(cvm, 0x3001, 0x5C);
            cvm.RemoveHandlers();
            Assert.False(poll.CanExecute(null));

            cvm.AttachHandlers(_board.HandlerFactory);
            Assert.True(poll.CanExecute(null));
            poll.Execute(null);
            Assert.Equal(0x5C, (int)cvm.GetRegister(0x3001).Data);
        }

        [Fact]
        public void UnknownProtocol_FallsBackToSpi()
        {
            var cvm = Connect();
            cvm.ActiveRegisterProtocol = RegisterProtocolIndicators.UNKNOWN;
            Assert.Equal(RegisterProtocolIndicators.Spi, cvm.ActiveRegisterProtocol);
            Assert.True(cvm.Controller.IsReadEnabled);
        }

        [Fact]
        public void WrittenWideRegister_LeavesTheUpdatedList()
        {
            // No board here: the mock register controller takes the writes.
            var cvm = new TestClockViewModel();
            ((StandardClockController)cvm.Controller).RegisterController = new MockRegisterController();
            // Setting the 16-bit field marks only WIDE_R as pending.
            cvm.GetBitField("WIDE").Data = 0x1234;
            Assert.Single(cvm.RegisterMap.UpdatedRegisters);
            cvm.Controller.WriteRegisters(cvm.RegisterMap.UpdatedRegisters);
            Assert.Empty(cvm.RegisterMap.UpdatedRegisters);
        }

        [Fact]
        public void DialogTitle_FallsBackToTheGroupName()
        {
            var dialog = (FunctionalDialogViewModel)((IViewModelProvider)new TestClockViewModel()).GetViewModel("PLL_A");
            // PLL_A has no display name in the map, so the title is built from the acronym, with
            // the underscore shown as a space.
            Assert.Equal("PLL A", dialog.Title);
        }
    }
}
