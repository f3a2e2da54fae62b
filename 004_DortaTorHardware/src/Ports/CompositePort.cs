/*
 * Models an addressed port as a composite bit field made of one single-bit pin per position. The
 * constructor adds one pin per bit. Each added pin's direction event is forwarded, so listeners on
 * the port hear about any single pin changing direction. Setting the direction of the whole port
 * writes every pin while a guard flag is raised, so the port raises one combined event rather than
 * one per pin.
 */
using System;
using System.Collections.Generic;
using DortaTor.Common;
using DortaTor.Common.BitFields;

namespace DortaTor.Hardware.Ports
{
    public class CompositePort : CompositeBitField, IPort
    {
        private int _address;
        private bool _changingDirection;

        /// <summary>
        /// Pin i is named "name[i]" and takes bit i of defaultData and bit i of direction. For a
        /// length of 8, the pins run from name[0] to name[7].
        /// </summary>
        public CompositePort(string name, string description, int length, int address, BitVector defaultData, BitVector direction) : base(name, description, length)
        {
            _address = address;
            for (int i = 0; i < length; ++i)
            {
                AddField(i, new Pin(String.Format("{0}[{1}]", name, i), "", defaultData[i], direction[i]));
            }
            _changingDirection = false;
        }

        /// <summary>
        /// Port whose pins start with zero data, all inputs.
        /// </summary>
        public CompositePort(string name, string description, int length, int address)
            : this(name, description, length, address, new BitVector(length), new BitVector(length))
        {
        }

        #region CompositePort Members

        /// <summary>
        /// Hooking the event here, rather than in the constructor, means any pin added through
        /// AddField reports its direction changes to the port.
        /// </summary>
        protected override void OnFieldAdded(BitFieldEventArgs e)
        {
            IPinField pin = e.Field as IPinField;
            if (pin != null)
            {
                pin.DirectionChanged += new EventHandler(field_DirectionChanged);
            }
            base.OnFieldAdded(e);
        }

        protected override void OnFieldRemoved(BitFieldEventArgs e)
        {
            IPinField pin = e.Field as IPinField;
            if (pin != null)
            {
                pin.DirectionChanged -= new EventHandler(field_DirectionChanged);
            }
            base.OnFieldRemoved(e);
        }

        /// <summary>
        /// Suppressed while the Direction setter is rewriting pins, so a bulk change raises a
        /// single DirectionChanged instead of one per pin.
        /// </summary>
        private void field_DirectionChanged(object sender, EventArgs e)
        {
            if (!_changingDirection)
            {
                OnDirectionChanged(new EventArgs());
            }
        }
        #endregion

        #region ~ IPortField ~

        public BitVector Direction
        {
            get
            {
                // Builds the vector from each field's own direction bits, placed at that field's
                // section. A port made of pins therefore reads as one bit per pin, with 1 meaning
                // output.
                BitVector retval = new BitVector(Length);
                foreach (KeyValuePair<BitVector.Section, IBitField> field in Fields)
                {
                    retval[field.Key] = (field.Value as IPinField).Direction;
                }
                return retval;
            }
            set
            {
                // A value equal to the current directions is ignored, so a no-op write raises no
                // event.
                if (!Direction.Equals(value))
                {
                    BitVector newValue = new BitVector(Length, value);
                    _changingDirection = true;
                    // Each field receives the slice of value at its section. The flag is cleared
                    // before the single event is raised.
                    foreach (KeyValuePair<BitVector.Section, IBitField> field in Fields)
                    {
                        (field.Value as IPinField).Direction = value[field.Key];
                    }
                    _changingDirection = false;
                    OnDirectionChanged(new EventArgs());
                }
            }
        }
        #endregion

        public event EventHandler DirectionChanged;
        protected virtual void OnDirectionChanged(EventArgs e)
        {
            if (DirectionChanged != null)
            {
                DirectionChanged(this, e);
            }
        }

        public int Address
        {
            get
            {
                return _address;
            }
        }

        /// <summary>
        /// Copies the field values into a list and indexes it, so the index follows the enumeration
        /// order of Fields. An index outside the range 0 to count minus 1 throws.
        /// </summary>
        public IPinField GetPin(int index)
        {
            List<IBitField> fields = new List<IBitField>(Fields.Values);
            return fields[index] as IPinField;
        }
    }
}
