using System;
using DortaTor.Memory.BitFields;
using Microsoft.Practices.Prism.Events;

namespace DortaTor.Memory.Wpf.ViewModels
{
    /// <summary>
    /// This class defines the underlying view model for a <see cref="BitField"/>.
    /// </summary>
    public class BitFieldViewModel : MapComponentViewModelBase
    {
        #region Private Fields
        bool _isFocused;
        #endregion Private Fields

        #region Public Constructors
        /// <summary>
        /// Initializes a new instance of the <see cref="BitFieldViewModel"/> class.
        /// </summary>
        /// <param name="wrappedField">The wrapped <see cref="BitField"/>.</param>
        public BitFieldViewModel(BitField wrappedField)
            : this(wrappedField, new EventAggregator())
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="BitFieldViewModel"/> class.
        /// </summary>
        /// <param name="wrappedField">The wrapped <see cref="BitField"/>.</param>
        /// <param name="eventAggregator">The application event aggregator.</param>
        public BitFieldViewModel(BitField wrappedField, IEventAggregator eventAggregator)
            : base(wrappedField, eventAggregator)
        {
			// Each view model re-raises the field's DataChanged as a change of Data, so bindings
			// to Data refresh when the underlying bits change, even if the write came from
			// elsewhere.
			WrappedField.DataChanged += new EventHandler(_WrappedField_DataChanged);
            _isFocused = false;
        }
        #endregion Public Constructors
        #region Public Events

		/// <summary>
		/// Occurs when the <see cref="IsFocused"/> value changes.
		/// </summary>
		public event EventHandler IsFocusedChanged;

		#endregion Public Events

        #region Public Properties

		#region WrappedField
		/// <summary>
        /// Gets the underlying <see cref="BitField"/>.
		/// </summary>
        public BitField WrappedField
		{
			// Null when the component passed to the base constructor is not a BitField, and every
			// member below that reads it would then throw.
			get { return MapComponent as BitField; }
        }
		#endregion WrappedField

		#region Implementation
		/// <summary>
		/// Gets this <see cref="BitField"/>'s <see cref="BitImplementation"/>.
		/// </summary>
		public BitImplementation Implementation
		{
			get { return WrappedField.Implementation; }
		}
		#endregion Implementation

        #region UISettings
        /// <summary>
        /// Gets this <see cref="BitField"/>'s <see cref="BitFieldUISettings"/>.
        /// </summary>
        public BitFieldUISettings UISettings
        {
            get { return WrappedField.UISettings; }
        }
        #endregion UISettings

		#region Data
		/// <summary>
		/// Gets the <see cref="BitField"/>'s current data decoded by its <see cref="BitFieldUISettings"/>.
		/// </summary>
		public object Data
		{
			// Reads and writes go through the field's UI settings, which decode and encode the raw
			// bits, so the bound type depends on the settings (for example a bool for boolean
			// settings).
			get { return this.UISettings.GetData(this.WrappedField); }
			set { this.UISettings.SetData(this.WrappedField, value); }
		}
		#endregion Data

        #region IsFocused
        /// <summary>
        /// Gets or sets whether this <see cref="BitField"/> has an associated help context.
        /// </summary>
        public bool IsFocused
        {
            get { return _isFocused; }
            set
            {
                // The value is stored and both notifications fire even when the new value equals
                // the old one, so setting true twice announces focus twice.
                _isFocused = value;

                // Listeners of IsFocusedChanged are told first, then the context request goes up
                // the chain of group and map view models.
                this.OnIsFocusedChanged(new EventArgs());
                this.RaiseRequestMapContext(this.WrappedField, _isFocused);
            }
        }
        #endregion IsFocused

		#endregion Public Properties

        #region Protected Methods

        /// <summary>
        /// Raises the <see cref="IsFocusedChanged"/> event.
        /// </summary>
        /// <param name="e"><see cref="EventArgs"/> provided to any <see cref="IsFocusedChanged"/> event handler.</param>
        protected virtual void OnIsFocusedChanged(EventArgs e)
        {
            // Copy to temporary variable to be thread-safe.
            EventHandler handler = this.IsFocusedChanged;
            // Reading the delegate into a local means a handler removed on another thread between
            // the check and the call cannot leave a null to invoke.
            if (handler != null)
                handler(this, e);
        }

        #endregion Protected Methods

		#region Private Methods

		/// <summary>
		/// The handler is attached in the constructor and never detached, so the field keeps this
		/// view model reachable for as long as the field lives.
		/// </summary>
		private void _WrappedField_DataChanged(object sender, EventArgs e)
		{
			// The name must match the Data property exactly, or bound controls will not refresh.
			this.NotifyPropertyChanged("Data");
		}

		#endregion Private Methods

    }
}
