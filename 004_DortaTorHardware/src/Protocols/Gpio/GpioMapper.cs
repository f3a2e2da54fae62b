/*
 * Serves as the base for a pin mapper bound to one hardware reference. It maps pin groups only for
 * hardware that matches that reference.
 */
using System.Collections.Generic;
using DortaTor.Hardware.Ports;

namespace DortaTor.Hardware.Protocols.Gpio
{
    public abstract class GpioMapper : IPinMapper
    {
        private HardwareReference _hardwareRef;

        protected GpioMapper(HardwareReference hardwareRef)
        {
            _hardwareRef = hardwareRef;
        }

        protected GpioMapper() : this(null)
        {
        }

        #region ~ IPinMapper ~
        public HardwareReference HardwareRef
        {
            get { return _hardwareRef; }
            protected set { _hardwareRef = value; }
        }

        /// <summary>
        /// Returns null for hardware that does not match, and GpioProtocol then moves on to the
        /// next mapper. A null reference, as left by the parameterless constructor, throws here
        /// unless a subclass assigns HardwareRef.
        /// </summary>
        public IEnumerable<PinGroup> MapPins(IHardwareInfo hardwareInfo,
            IEnumerable<PinGroup> pinGroups)
        {
            return (_hardwareRef.IsMatch(hardwareInfo))? 
                MapPins(pinGroups) : null;
        }

        protected abstract IEnumerable<PinGroup> MapPins(IEnumerable<PinGroup> pinGroups);
        #endregion
    }
}
