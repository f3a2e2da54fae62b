using System;
using System.Linq;

namespace DortaTor.Common.BitFields
{
    /// <summary>
    /// Provides a simple implementation of the <see cref="IBitField"/> interface.
    /// </summary>
    public class SimpleBitField : IBitField
    {
        #region Instance Members
        #region Member Fields

        private string _name;
        private string _description;
        private BitVector _data;
        private BitVector _defaultData;

        #endregion

        #region Constructors
        /// <summary>
        /// Constructs a new instance.
        /// </summary>
        /// <param name="name">The name.</param>
        /// <param name="description">The description.</param>
        /// <param name="defaultData">The default data.</param>
        public SimpleBitField(string name, string description, BitVector defaultData)
        {
            _name = name;
            _description = description;
            _defaultData = defaultData;
            // The working data starts as a copy of the default, so changing it never alters the
            // default vector.
            _data = new BitVector(defaultData);
        }
        #endregion

        #region Events
        /// <summary>
        /// Raises the <see cref="DataAsserted"/> event.
        /// </summary>
        /// <param name="e">The event arguments.</param>
        protected virtual void OnDataAsserted(EventArgs e)
        {
            if (DataAsserted != null)
                DataAsserted(this, e);
        }
        /// <summary>
        /// Raises the <see cref="DataChanged"/> event.
        /// </summary>
        /// <param name="e">The event arguments.</param>
        protected virtual void OnDataChanged(EventArgs e)
        {
            if (DataChanged != null)
                DataChanged(this, e);
        }
        #endregion

        #region Properties

        /// <summary>
        /// Gets the length.
        /// </summary>
        /// <value>
        /// An integer greater than zero that represents the length of this field.
        /// </value>
        /// <remarks>
        /// The length of the bit field is the same as the default data in bits.
        /// </remarks>
        public int Length
        {
            get
            {
                // The length comes from the default data, so every later assignment is sized to
                // this length.
                return _defaultData.Length;
            }
        }
        #endregion

        /// <summary>
        /// Gets or sets the data.
        /// </summary>
        /// <value>
        /// A BitVector data type that represents the data.
        /// </value>
        /// <remarks>
        /// And instance of a bit vector is copied to set the value. Also, since the <see cref="BitVector"/> is a mutable struct, it is copied out of this object as it is retrieved from it.
        /// </remarks>
        public BitVector Data
        {
            get
            {
                return _data;
            }
            set
            {
                // Equal data raises no DataChanged event, so setting the same value twice notifies
                // only once.
                if (_data != value)
                {
                    // The stored value is rebuilt at the default length, so input of another
                    // length is fitted to this field and the caller's vector is not kept.
                    _data = new BitVector(_defaultData.Length, value);
                    OnDataChanged(new EventArgs());
                }
            }
        }
        /// <summary>
        /// Gets the default data.
        /// </summary>
        /// <value>
        /// A BitVector data type that represents the default data.
        /// </value>
        public BitVector DefaultData
        {
            get
            {
                return _defaultData;
            }
        }

        #region Methods

        /// <summary>
        /// Asserts the data stored in this instance.
        /// </summary>
        /// <remarks>
        /// This method notifies clients of the DataAsserted event that this instance asserts its data.
        /// </remarks>
        public void Assert()
        {
            // Assert changes no data; it only tells listeners that the current data is committed.
            OnDataAsserted(new EventArgs());
        }
        /// <summary>
        /// Resets the data stored in this instance.
        /// </summary>
        public void Reset()
        {
            // Going through the Data setter means a reset raises DataChanged only when the data
            // actually differs from the default.
            Data = _defaultData;
        }
        #endregion

        #region Events
        /// <summary>
        /// Occurs when the data is asserted.
        /// </summary>
        /// <remarks>
        /// This event must be raised by client code using the <see cref="Assert"/> method.
        /// </remarks>
        public event EventHandler DataAsserted;
        /// <summary>
        /// Occurs when the data is changed.
        /// </summary>
        public event EventHandler DataChanged;
        #endregion

        #region Data Display Information

        /// <summary>
        /// Gets the name of the data.
        /// </summary>
        public string Name
        {
            get
            {
                return _name;
            }
        }
        /// <summary>
        /// Gets the data description.
        /// </summary>
        public string Description
        {
            get
            {
                return _description;
            }
        }
        #endregion
        #endregion
    }
}
