/*
 * Forwards SPI transfers to the native library using the owning board's handle.
 */
using DortaTor.Hardware.Protocols.Spi;
using DortaTor.Clock.Hardware.Imports;
using DortaTor.Hardware.Protocols.Gpio;

namespace DortaTor.Clock.Hardware
{
    internal class ClockEvalSpiHandler : HscSpiHandler
    {
        private ClockEvalBoard _evalBoard;

        internal ClockEvalSpiHandler(ClockEvalBoard evalBoard)
        {
            _evalBoard = evalBoard;
        }

        public override byte[] Read(byte[] writeData, int readLength)
        {
            // The boolean argument is true only when Connection is FourWire; any other connection
            // setting passes false.
            return RaldarenClockEval.SpiRead( _evalBoard.Handle, writeData, readLength, Connection == SpiConnection.FourWire );
        }

        public override void Write(byte[] writeData)
        {
            RaldarenClockEval.SpiWrite( _evalBoard.Handle, writeData );
        }
    }
}
