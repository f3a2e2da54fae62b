/*
 * Represents one bit of a port, holding a data bit and an input or output direction. Direction is
 * exposed in two ways: as a PinDirection value, and through the interface as a one-bit vector
 * where 1 means output. Any actual change raises DirectionChanged.
 */
using System;
using DortaTor.Common;
using DortaTor.Common.BitFields;

namespace DortaTor.Hardware.Ports
{
    public class Pin : SimpleBitField, IPinField
    {
        private PinDirection _direction;

        public Pin(string name, string description, int defaultData, PinDirection direction) :
            base(name, description, new BitVector(1, defaultData))
        {
            _direction = direction;
        }

        /// <summary>
        /// Rejects default data that is not exactly one bit wide. It then sets the direction from
        /// the vector, where a true bit means output.
        /// </summary>
        internal Pin(string name, string description, BitVector defaultData, BitVector direction) :
            base(name, description, defaultData)
        {
            if (defaultData.Length != 1)
            {
                throw new ArgumentException("Pin default data length must be equal to 1.", "defaultData");
            }
            ((IPinField)this).Direction = direction;
        }

        #region IPinField Members
        public PinDirection Direction
        {
            get
            {
                return _direction;
            }
            set
            {
                // Assigning the current direction again raises no event.
                if (value != _direction)
                {
                    _direction = value;
                    OnDirectionChanged(new EventArgs());
                }
            }
        }

        protected virtual void OnDirectionChanged(EventArgs e)
        {
            if (DirectionChanged != null)
            {
                DirectionChanged(this, e);
            }
        }

        #endregion
        #region ~ IPortField ~

        BitVector IPinField.Direction
        {
            get
            {
                // Any direction other than Output reads as 0.
                if (Direction != PinDirection.Output)
                {
                    return new BitVector(1, 0);
                }
                return new BitVector(1, 1);
            }
            set
            {
                Direction = ((bool)value)? PinDirection.Output : PinDirection.Input;
            }
        }

        public event EventHandler DirectionChanged;
        #endregion
    }
}
