using System;
using System.Linq;

namespace DortaTor.Common.BitFields
{
    /// <summary>
    /// Event arguments associated with a field being added or removed.
    /// </summary>
    /// <remarks>
    /// A field has been added or removed if a field was added or removed from a dictionary or collection that such events are associated with.
    /// </remarks>
    public sealed class BitFieldEventArgs : EventArgs
    {
        // the bit field
        private IBitField _field;

        /// <summary>
        /// Creates a new instance of the same class.
        /// </summary>
        /// <param name="field"></param>
        /// <remarks>
        /// This constructor simply initializes the public property Field using the constructor's argument.
        /// </remarks>
        public BitFieldEventArgs(IBitField field)
        {
            // The field is stored as given, so a null field passes through to handlers unchanged.
            _field = field;
        }

        /// <summary>
        /// Gets the field associated with this event.
        /// </summary>
        public IBitField Field
        {
            get
            {
                // Handlers in the composite field subscribe to and unsubscribe from events on this
                // object, so it must be the same instance that was added or removed.
                return _field;
            }
        }
    }
}
