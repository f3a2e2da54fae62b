using System;
using System.Collections.Generic;
using Microsoft.Practices.Prism.Events;

namespace DortaTor.Memory.Wpf.ViewModels
{
    /// <summary>
    /// This class defines the underlying view model for a <see cref="FunctionalGroup"/>.
    /// </summary>
    public class FunctionalGroupViewModel : MapComponentViewModelBase
    {
        /// <summary>
        /// One lock guards the lazy building of both Fields and Groups.
        /// </summary>
        private object _lockObject = new object();

        #region Private Fields
        IDictionary<string, BitFieldViewModel> _fields;
        IDictionary<string, FunctionalGroupViewModel> _groups;
        #endregion Private Fields

        #region Public Constructors
        /// <summary>
        /// Initializes a new instance of the <see cref="FunctionalGroupViewModel"/> class.
        /// </summary>
        /// <param name="wrappedGroup">The wrapped <see cref="FunctionalGroup"/>.</param>
        public FunctionalGroupViewModel(IFunctionalGroup wrappedGroup)
            : this(wrappedGroup, new EventAggregator())
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FunctionalGroupViewModel"/> class.
        /// </summary>
        /// <param name="wrappedGroup">The wrapped <see cref="FunctionalGroup"/>.</param>
        /// <param name="eventAggregator">The application event aggregator.</param>
        public FunctionalGroupViewModel(IFunctionalGroup wrappedGroup, IEventAggregator eventAggregator)
            : base(wrappedGroup, eventAggregator)
        {
            // Both dictionaries are built on first access, so child view models are created only
            // when a layout asks for them.
            _fields = null;
            _groups = null;
        }
        #endregion Public Constructors
        #region Public Properties

        #region WrappedGroup
        /// <summary>
        /// Gets the underlying <see cref="FunctionalGroup"/>.
        /// </summary>
        public IFunctionalGroup WrappedGroup
        {
            get { return MapComponent as IFunctionalGroup; }
        }
        #endregion WrappedGroup

        #region Fields
        /// <summary>
        /// Gets a dictionary of this <see cref="FunctionalGroupViewModel"/>'s <see cref="BitFieldViewModel"/>'s 
        /// keyed by their associated <see cref="BitField.Name"/>.
        /// </summary>
        public IDictionary<string, BitFieldViewModel> Fields
        {
            get 
            {
                // The null test is made outside the lock and not repeated inside it, so two
                // threads that both see null may each build a dictionary, and the later assignment
                // replaces the earlier one.
                if (_fields == null)
                    lock (_lockObject)
                    {
                        // Children are added to the dictionary while it is being filled, so a
                        // reader on another thread can see a partly built dictionary.
                        _fields = new Dictionary<string, BitFieldViewModel>();
                        foreach (BitField field in this.WrappedGroup.Fields)
                        {
                            BitFieldViewModel childVm = new BitFieldViewModel(field, this.EventAggregator);
                            // Dictionary.Add throws ArgumentException if two fields in the group
                            // share a name.
                            _fields.Add(field.Name, childVm);

                            // Child focus requests are re-raised from this group, so a request
                            // climbs each level up to the map.
                            childVm.RequestMapContext += _MapComponent_RequestMapContext;
                        }
                    }

                return _fields; 
            }
        }
        #endregion Fields

        #region Groups
        /// <summary>
        /// Gets a list of this <see cref="FunctionalGroupViewModel"/>'s <see cref="FunctionalGroup"/>'s.
        /// </summary>
        public IDictionary<string, FunctionalGroupViewModel> Groups
        {
            get 
            {
                if (_groups == null)
                    lock (_lockObject)
                    {
                        _groups = new Dictionary<string, FunctionalGroupViewModel>();
                        // The cast to the concrete FunctionalGroup throws InvalidCastException for
                        // any other IFunctionalGroup in Groups.
                        foreach (FunctionalGroup group in this.WrappedGroup.Groups)
                        {
							FunctionalGroupViewModel childVm = new FunctionalGroupViewModel(group, this.EventAggregator);
                            // Group names must be unique among siblings, or Add throws.
                            _groups.Add(group.Name, childVm);

                            // Same bubbling as for fields: a nested group's request is re-raised
                            // from its parent.
                            childVm.RequestMapContext += _MapComponent_RequestMapContext;
                        }
                    }

                return _groups;
            }
        }
        #endregion Groups

        #endregion Public Properties

		#region Private Methods

		/// <summary>
		/// The original component and flag are kept, so the top-level listener learns which field
		/// asked for context, not which group passed it on.
		/// </summary>
		private void _MapComponent_RequestMapContext(object sender, MapContextEventArgs e)
		{
			this.RaiseRequestMapContext(e.MapComponent, e.IsContextRequested);
		}
		#endregion Private Methods
	}
}
