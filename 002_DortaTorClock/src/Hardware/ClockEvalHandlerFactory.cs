/*
 * Maps a requested protocol handler base type to this board's implementation of it, bound to the
 * board passed in at construction. Each call creates a new handler, and any type it does not
 * support yields null.
 */
using System;
using DortaTor.Hardware.Protocols;
using DortaTor.Hardware.Protocols.Spi;
using DortaTor.Hardware.Protocols.I2C;
using DortaTor.Hardware.Protocols.Gpio;

namespace DortaTor.Clock.Hardware
{
    internal class ClockEvalHandlerFactory : IProtocolHandlerFactory
    {
        private ClockEvalBoard _evalBoard;

        internal ClockEvalHandlerFactory(ClockEvalBoard evalBoard)
        {
            _evalBoard = evalBoard;
        }

        public IProtocolHandler CreateProtocolHandler(Type handlerType)
        {
            // Exact type comparison with Equals, so a subclass or interface of a supported handler
            // type is not matched and returns null.
            if (handlerType.Equals(typeof(HscSpiHandler)))
            {
                return new ClockEvalSpiHandler(_evalBoard);
            }
            if (handlerType.Equals(typeof(HscI2CHandler)))
            {
                return new ClockEvalI2CHandler(_evalBoard);
            }
            if (handlerType.Equals(typeof(GpioHandler)))
            {
                return new ClockEvalGpioHandler(_evalBoard);
            }
            return null;
        }
    }
}
