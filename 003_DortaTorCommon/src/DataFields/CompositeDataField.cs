using System;
using System.Collections.Generic;
using System.Linq;

namespace DortaTor.Common.DataFields
{
    /// <summary>
    /// Provides a base class for implementations of the <see cref="IDataField{TData}"/> interface that aggregate such fields.
    /// </summary>
    /// <typeparam name="TData"></typeparam>
    /// <remarks>
    /// This class provides a uniform approach to dealing with composite data fields, that is, data fields that aggregate one or more data fields.
    /// <para>
    /// A composite data structure has 2 distinguishable data: the data that it aggregates, and the aggregation of such data, called
    /// an aggregation unit. An example of this is a camera registers that is a data field which aggregates various data fields into an aggregation unit. This class would
    /// be useful in that framework. The <see cref="Data"/> property of the <see cref="IDataField{TData}"/> interface would retrieve the aggregation of the aggregated data fields.
    /// </para>
    /// <para>
    /// With the access to the aggregation as a whole, the aggregated data fields are entirely hidden. The <see cref="GetEnumerator"/> method is available for clients
    /// to retrieve the sub data fields individually. Users of this class can call the members individually to accomplish this.
    /// </para>
    /// <para>
    /// Deriving classes do not need to implement the <see cref="IDataField{TData}.DataAsserted"/>, <see cref="IDataField{TData}.DataChanged"/>, <see cref="IDataField{TData}.DefaultData"/>, or <see cref="IDataField{TData}.Data"/> members. These members
    /// are implemented but keep in mind that the implementation of the <see cref="IDataField{TData}.Data"/> member expects the SetData and GetData methods to be provided, which are abstract, and the implementation
    /// of the <see cref="IDataField{TData}.DefaultData"/> member expects the GetDefaultData method to be provided, which is abstract.
    /// </para>
    /// </remarks>
    public abstract class CompositeDataField<TData> : IDataField<TData>, IEnumerable<IDataField<TData>>
    {
        /// <summary>
        /// Returns an enumerator for the sub data fields.
        /// </summary>
        /// <returns></returns>
        /// <remarks>
        /// Since the composite data fields do aggregate sub data fields, the sub fields can be retrieved so that they can be modified individually. This
        /// method retreives such sub data fields in the form of enumerator, so that they can be modified. This is the recommended way that clients of this class
        /// have access the aggregated data fields.
        /// </remarks>
        public abstract IEnumerator<IDataField<TData>> GetEnumerator();
        #region Member Fields

        private string _name;
        private string _description;
        /// <summary>
        /// Starting as already asserted means no DataAsserted event fires until something has
        /// changed first.
        /// </summary>
        private bool _hasAsserted;
        private bool _isItemChanged;
        /// <summary>
        /// Set while this instance itself pushes data into or asserts its sub-fields, so their
        /// cascading notices are merged into one event.
        /// </summary>
        private bool _isActive;

        #endregion

        #region Construction

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        /// <param name="name"></param>
        /// <param name="description"></param>
        /// <remarks>
        /// This constructor is only useful to derived classes. It is protected for that very reason.
        /// </remarks>
        protected CompositeDataField(string name, string description)
        {
            _name = name;
            _description = description;
            _hasAsserted = true;
            _isItemChanged = false;
            _isActive = false;
        }
        
        #endregion

        /// <summary>
        /// Gets the default data.
        /// </summary>
        /// <value>
        /// The default data, this type is declared in the concrete classes.
        /// </value>
        protected abstract TData GetDefaultData();
        /// <summary>
        /// Gets the data.
        /// </summary>
        /// <value>
        /// The data of the type specified by deriving classes.
        /// </value>
        protected abstract TData GetData();
        /// <summary>
        /// Sets the data.
        /// </summary>
        /// <param name="data">The data to set.</param>
        protected abstract void SetData(TData data);

        #region Event Members
        #region Event Raising

        /// <summary>
        /// Raises the DataAsserted event.
        /// </summary>
        /// <param name="e">The provided event arguments.</param>
        /// <remarks>
        /// Classes that derive from this class should use this member to raise <see cref="DataAsserted"/> event. This member actually raises
        /// the event.
        /// </remarks>
        protected virtual void OnDataAsserted(EventArgs e)
        {
            // The event is raised at most once per change: after firing, _hasAsserted blocks
            // repeats until DataChanged clears it.
            if (!_isActive && !_hasAsserted)
            {
                if (DataAsserted != null)
                    DataAsserted(this, e);

                _hasAsserted = true;
            }
        }
        /// <summary>
        /// Raises the DataChanged event.
        /// </summary>
        /// <param name="e"></param>
        /// <remarks>
        /// Classes that derive from this class should use this member to raise <see cref="DataChanged"/> event. This member actually raises
        /// the event.
        /// </remarks>
        protected virtual void OnDataChanged(EventArgs e)
        {
            // Sub-field changes made during a bulk set or reset only mark _isItemChanged; the
            // single event is raised once the bulk work ends.
            if (!_isActive && _isItemChanged)
            {
                if (DataChanged != null)
                    DataChanged(this, e);

                _isItemChanged = false;
                // A change re-arms assertion, so the next Assert raises DataAsserted again.
                _hasAsserted = false;
            }
        }



        /// <summary>
        /// Notify this that a field has asserted.
        /// </summary>
        /// <remarks>
        /// This member raises the <see cref="DataAsserted"/> if this has not asserted data.
        /// </remarks>
        protected void NotifyFieldDataAsserted()
        {
            OnDataAsserted(new EventArgs());
        }

        /// <summary>
        /// Notify this that a field has changed.
        /// </summary>
        /// <remarks>
        /// Any class that derives from this name should use this method when that aggregated property have changed. This member raises the
        /// <see cref="DataChanged"/> event.
        /// </remarks>
        protected void NotifyFieldDataChanged()
        {
            // Setting the flag first lets OnDataChanged raise the event now, or defer it if a bulk
            // operation is running.
            _isItemChanged = true;
            OnDataChanged(new EventArgs());
        }


        #endregion
        #region Events

        /// <summary>
        /// Indicates that the data has been asserted.
        /// </summary>
        /// <remarks>This event is raised only if data has been changed since the last assertion.</remarks>
        public event EventHandler DataAsserted;
        /// <summary>
        /// Indicates that this instance has been changed.
        /// </summary>
        /// <remarks>This event is raised only when an aggregated field has been changed.</remarks>
        public event EventHandler DataChanged;
        #endregion

        #endregion

        #region Composite Data Field Members

        /// <summary>
        /// Gets or sets the data.
        /// </summary>
        /// <value>
        /// An instance of the type associated with the derived class.
        /// </value>
        /// <remarks>
        /// The <see cref="SetData"/> and <see cref="GetData"/> are the primitives used to implement this property. The object returned is new and created by the derived class.
        /// </remarks>
        public TData Data
        {
            get
            {
                return GetData();
            }
            set
            {
                // With the flag set, each sub-field change only marks the change, and the one
                // DataChanged below covers them all. If SetData throws, the flag is still
                // cleared.
                _isActive = true;
                try
                {
                    SetData(value);
                }
                finally
                {
                    _isActive = false;
                }

                // When no sub-field actually changed, _isItemChanged is false and no event is
                // raised.
                OnDataChanged(new EventArgs());
            }
        }
        /// <summary>
        /// Gets the default data.
        /// </summary>
        /// <value>
        /// The default data as created by the <see cref="GetDefaultData"/> property.
        /// </value>
        public TData DefaultData
        {
            get
            {
                return GetDefaultData();
            }
        }

        /// <summary>
        /// Asserts the data stored in this instance.
        /// </summary>
        /// <remarks>
        /// The implementation of this member asserts the data in all  the sub data fields that this class aggregates and raises
        /// the DataAsserted event by calling the <see cref="OnDataAsserted"/> member.
        /// </remarks>
        /// <seealso cref="IDataField{T}"/>
        public void Assert()
        {
            _isActive = true;
            // Sub-field assertions raised here are held back by _isActive, so the composite raises
            // one DataAsserted of its own.
            foreach (IDataField<TData> field in this)
                field.Assert();
            _isActive = false;

            // Clearing the flag forces DataAsserted to be raised for an explicit Assert even if
            // nothing changed.
            _hasAsserted = false;
            OnDataAsserted(new EventArgs());
        }
        /// <summary>
        /// Resets the data used by this to its default value.
        /// </summary>
        /// <remarks>The data is set to the default value as provided by the <see cref="IDataField{TData}.DefaultData"/> member, this member also raises the DataChanged event
        /// by calling the <see cref="OnDataChanged"/> member.</remarks>
        /// <seealso cref="IDataField{TData}"/>
        public void Reset()
        {
            _isActive = true;
            foreach (IDataField<TData> field in this)
                field.Reset();
            _isActive = false;

            // The event is raised only if at least one sub-field actually differed from its
            // default.
            OnDataChanged(new EventArgs());
        }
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

        #region IEnumerable Implementation

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
        #endregion
    }
}
