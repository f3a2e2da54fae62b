/*
 * Groups several pin fields under an ID and treats them as one pin with a single direction.
 * Reading the group's direction collects each member's direction bit, and the group counts as
 * output when that vector converts to true. Setting the direction drives every member to the same
 * value and raises one DirectionChanged. A change made to a member outside that bulk set is
 * forwarded as it happens.
 */
using System;
using System.Collections.Generic;
using DortaTor.Common;
using DortaTor.Common.BitFields;

namespace DortaTor.Hardware.Ports
{
    public class PinGroup : CompositeBitField, IPinField
    {
        private string _id;
        private bool _changingDirection;

        /// <summary>
        /// A null or empty name falls back to the id, so a group built with id "D" and name "" is
        /// named "D".
        /// </summary>
        public PinGroup(string id, string name, string description, int length) :
            base((name == null || name == "")? id: name, description, length)
        {
            _id = id;
            _changingDirection = false;
        }

        public string ID
        {
            get { return _id; }
        }

        #region IPinField Members
        public PinDirection Direction
        {
            get
            {
                if (!(bool)((IPinField)this).Direction)
                    return PinDirection.Input;
                return PinDirection.Output;
            }
            set
            {
                ((IPinField)this).Direction = 
                    new BitVector(Length, (value == PinDirection.Output));
            }
        }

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
        /// Member events are ignored while the group's own setter is running, so a bulk change
        /// produces exactly one event from the group.
        /// </summary>
        private void field_DirectionChanged(object sender, EventArgs e)
        {
            if (!_changingDirection)
            {
                OnDirectionChanged(new EventArgs());
            }
        }
        
        #endregion
        #region ~ IPinField ~

        BitVector IPinField.Direction
        {
            get
            {
                BitVector retval = new BitVector(Length);
                foreach (KeyValuePair<BitVector.Section, IBitField> field in Fields)
                {
                    retval[field.Key] = (field.Value as IPinField).Direction;
                }
                return retval;
            }
            set
            {
                // Both the current vector and the requested vector are reduced to a single
                // direction through the bool conversion. Members are written only when that
                // reduced direction changes, so a mix of bits in value is not applied bit by bit.
                PinDirection currentDirection = ((bool)((IPinField)this).Direction) ? PinDirection.Output : PinDirection.Input;
                PinDirection newDirection = ((bool)value) ? PinDirection.Output : PinDirection.Input;
                if (newDirection != currentDirection)
                {
                    _changingDirection = true;
                    int newValue = (newDirection == PinDirection.Output) ? 1 : 0;
                    foreach (KeyValuePair<BitVector.Section, IBitField> field in Fields)
                    {
                        (field.Value as IPinField).Direction = (BitVector)newValue;
                    }
                    _changingDirection = false;
                    OnDirectionChanged(new EventArgs());
                }
            }
        }
        #endregion

        #region ~ IPortField ~
        public event EventHandler DirectionChanged;
        protected virtual void OnDirectionChanged(EventArgs e)
        {
            if (DirectionChanged != null)
            {
                DirectionChanged(this, e);
            }
        }
        #endregion
    }
}
