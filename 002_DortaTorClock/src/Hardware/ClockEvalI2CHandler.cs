/*
 * Forwards I2C operations to the native library using the owning board's handle, keeping no state
 * of its own besides the board reference.
 */
using DortaTor.Hardware.Protocols.I2C;
using DortaTor.Clock.Hardware.Imports;

namespace DortaTor.Clock.Hardware
{
    internal class ClockEvalI2CHandler : HscI2CHandler
    {
        private ClockEvalBoard _evalBoard;

        internal ClockEvalI2CHandler(ClockEvalBoard evalBoard)
        {
            _evalBoard = evalBoard;
        }
        public override byte[] Read(byte i2cAddress, byte[] writeData, int readLength)
        {
            // Both writeData and readLength are passed in one native call, and the library's byte
            // array is returned as-is.
            return RaldarenClockEval.I2CRead( _evalBoard.Handle, i2cAddress, writeData, readLength );
        }

        public override void Write(byte i2cAddress, byte[] writeData)
        {
            RaldarenClockEval.I2CWrite( _evalBoard.Handle, i2cAddress, writeData );
        }

        public override void SetSpeed(I2CSpeed speed)
        {
            // The enum's underlying integer is what the library receives, so I2CSpeed values must
            // match its speed codes.
            RaldarenClockEval.I2CSetSpeed( _evalBoard.Handle, (int)speed );
        }

        public override int GetSpeed()
        {
            byte[] i2cSpeed = RaldarenClockEval.I2CGetSpeed( _evalBoard.Handle );
            // Only the first byte of the returned array is used as the speed value.
            return i2cSpeed[0];
        }

        public override int Ping(byte i2cAddress)
        {
            byte[] i2cPingResult = new byte[1];

            i2cPingResult = RaldarenClockEval.I2CPing( _evalBoard.Handle, i2cAddress );

            // The first result byte is returned as an int, and its meaning is left to the caller.
            return (int)i2cPingResult[0];
        }
    }
}
