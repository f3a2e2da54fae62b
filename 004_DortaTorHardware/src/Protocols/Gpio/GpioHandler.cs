/*
 * Serves as the abstract base for a GPIO handler. It keeps the pin mappers and ports that
 * subclasses register through the protected lists. Reading, writing and direction control of a
 * port are left to subclasses.
 */
using System.Collections.Generic;
using DortaTor.Common;
using DortaTor.Hardware.Ports;

namespace DortaTor.Hardware.Protocols.Gpio
{
    public abstract class GpioHandler : IPortController, IProtocolHandler
    {
        private List<IPinMapper> _pinMapperList;
        private List<IPort> _portList;

        protected GpioHandler()
        {
            _pinMapperList = new List<IPinMapper>();
            _portList = new List<IPort>();
        }

        #region ~ IProtocolHandler ~
        public IEnumerable<IPinMapper> PinMappers
        {
            get { return _pinMapperList; }
        }

        protected List<IPinMapper> PinMapperList
        {
            get { return _pinMapperList; }
        }

        public IEnumerable<IPort> Ports
        {
            get { return _portList; }
        }

        protected List<IPort> PortList
        {
            get { return _portList; }
        }

        /// <summary>
        /// Returns null, so this handler names no specific target.
        /// </summary>
        public object TargetIdentifier
        {
            get { return null; }
        }
        #endregion

        #region ~ IPortController ~
        /// <summary>
        /// Subclasses implement the device access here. GpioProtocol forwards its own Read, Write,
        /// GetDirection and SetDirection calls to these methods once a handler is attached.
        /// </summary>
        public abstract BitVector Read(IPort port);

        public abstract void Write(IPort port);

        public abstract BitVector GetDirection(IPort port);
        
        public abstract void SetDirection(IPort port);
        #endregion
    }
}
