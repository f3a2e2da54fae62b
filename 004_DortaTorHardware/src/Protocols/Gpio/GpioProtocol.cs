/*
 * Exposes GPIO as a port protocol and acts as its own port controller. It holds the hardware
 * description and the pin groups to be mapped. Attaching a handler from a factory supplies the
 * ports and runs the handler's pin mappers to produce the mapped groups. Reads, writes and
 * direction calls go to the handler when one is attached; otherwise they fall back to the port's
 * own values or do nothing.
 */
using System.Collections.Generic;
using System.Linq;
using DortaTor.Common;
using DortaTor.Common.DataFields;
using DortaTor.Hardware.Ports;

namespace DortaTor.Hardware.Protocols.Gpio
{
    public class GpioProtocol : IPortProtocol, IPortController
    {
        private IHardwareInfo _hardwareInfo;
        private IEnumerable<PinGroup> _pinGroups;
        private IEnumerable<PinGroup> _mappedGroups;
        private GpioHandler _handler;

        public GpioProtocol(IHardwareInfo hardwareInfo, IEnumerable<PinGroup> pinGroups)
        {
            _hardwareInfo = hardwareInfo;
            // Pin groups are kept only when hardware info is also given. Otherwise the list is
            // empty, so the parameterless form starts with nothing to map.
            if (_hardwareInfo != null && pinGroups != null)
                _pinGroups = pinGroups;
            else
                _pinGroups = Enumerable.Empty<PinGroup>();
            _mappedGroups = Enumerable.Empty<PinGroup>();
            _handler = null;
        }

        public GpioProtocol()
            : this(null, Enumerable.Empty<PinGroup>())
        {
        }

        public IHardwareInfo HardwareInfo
        {
            get { return _hardwareInfo; }
            set { _hardwareInfo = value; }
        }

        public IEnumerable<PinGroup> PinGroups
        {
            get { return _pinGroups; }
        }

        public IEnumerable<PinGroup> MappedGroups
        {
            get { return _mappedGroups; }
        }

        #region IPortProtocol Members

        public IEnumerable<IPort> Ports
        {
            get { return (_handler != null) ? _handler.Ports : Enumerable.Empty<IPort>(); }
        }

        #endregion

        public IProtocolHandler Handler
        {
            get { return _handler; }
        }
 
        public ProtocolSettings Settings
        {
            get { return null; }
        }

        #region ~ IProtocol ~
        public IProtocolHandler AttachHandler(IProtocolHandlerFactory handlerFactory)
        {
            // The factory result is cast with as, so a handler that is not a GpioHandler leaves
            // none attached. Mapping runs after the assignment because it needs that handler's
            // mappers.
            _handler = handlerFactory.CreateProtocolHandler(typeof(GpioHandler))
                as GpioHandler;
            _mappedGroups = _MapPins(_hardwareInfo, _pinGroups);
            return _handler;
        }

        /// <summary>
        /// Only drops the handler; MappedGroups still holds the groups from the last attach.
        /// </summary>
        public void RemoveHandler()
        {
            _handler = null;
        }

        /// <summary>
        /// Asks each mapper in turn and uses the first non-null result, so an earlier matching
        /// mapper hides any later ones. No handler, no groups, or no match yields an empty
        /// sequence.
        /// </summary>
        private IEnumerable<PinGroup> _MapPins(IHardwareInfo hardwareInfo, IEnumerable<PinGroup> pinGroups)
        {
            if (_handler != null && pinGroups.Any())
            {
                foreach (IPinMapper pinMapper in _handler.PinMappers)
                {
                    IEnumerable<PinGroup> output = pinMapper.MapPins(hardwareInfo, pinGroups);
                    if (output != null)
                    {
                        return output;
                    }
                }
            }
            return Enumerable.Empty<PinGroup>();
        }
        #endregion
        #region IDisplayInfo Members

        public string Name
        {
            get { return "GPIO"; }
        }

        public string Description
        {
            get { return ""; }
        }

        #endregion
        #region IPortControllerFactory Members

        public IPortController CreatePortController()
        {
            return this;
        }

        #endregion
        #region IPortController Members

        public BitVector Read(IPort port)
        {
            // Without a handler, reading returns the port's own data instead of the device state.
            return (_handler != null)?_handler.Read(port): port.Data;
        }

        public void Write(IPort port)
        {
            if (_handler != null)
                _handler.Write(port);
        }

        public BitVector GetDirection(IPort port)
        {
            return (_handler != null)?_handler.GetDirection(port): port.Direction;
        }

        public void SetDirection(IPort port)
        {
            if (_handler != null)
                _handler.SetDirection(port);
        }

        #endregion
    }
}
