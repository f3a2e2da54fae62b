using System.Collections.Generic;
using DortaTor.Memory.Maps;
using Microsoft.Practices.Prism.Events;

namespace DortaTor.Memory.Wpf.ViewModels
{
	/// <summary>
	/// This class defines the underlying view model for a <see cref="FunctionalMap"/>.
	/// </summary>
	public class FunctionalMapViewModel : MapComponentViewModelBase
	{
		/// <summary>
		/// Guards only the lazy build of Groups.
		/// </summary>
		private object _lockObject = new object();

		#region Private Fields
		IDictionary<string, FunctionalGroupViewModel> _groups;
		#endregion Private Fields

		#region Public Constructors
		/// <summary>
		/// Initializes a new instance of the <see cref="FunctionalMapViewModel"/> class.
		/// </summary>
		/// <param name="wrappedMap">The wrapped <see cref="FunctionalMap"/>.</param>
		public FunctionalMapViewModel(GenericMap<IFunctionalGroup> wrappedMap)
			: this(wrappedMap, new EventAggregator())
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="FunctionalMapViewModel"/> class.
		/// </summary>
		/// <param name="wrappedMap">The wrapped <see cref="FunctionalMap"/>.</param>
		/// <param name="eventAggregator">The application event aggregator.</param>
		public FunctionalMapViewModel(GenericMap<IFunctionalGroup> wrappedMap, IEventAggregator eventAggregator)
			: base(wrappedMap, eventAggregator)
		{

		}
		#endregion Public Constructors
		#region Public Properties

		#region WrappedMap
		/// <summary>
		/// Gets the underlying <see cref="FunctionalMap"/>.
		/// </summary>
		public GenericMap<IFunctionalGroup> WrappedMap
		{
			// Null if the component given to the base is not a GenericMap of IFunctionalGroup,
			// which makes Groups throw.
			get { return MapComponent as GenericMap<IFunctionalGroup>; }
		}
		#endregion WrappedMap

		#region Groups
		/// <summary>
		/// Gets a list of this <see cref="FunctionalMapViewModel"/>'s <see cref="FunctionalGroup"/>'s.
		/// </summary>
		public IDictionary<string, FunctionalGroupViewModel> Groups
		{
			get 
			{
				// Checked once, outside the lock, so concurrent first readers can each build the
				// dictionary, and the last one built is kept.
				if (_groups == null)
					lock (_lockObject)
					{
						_groups = new Dictionary<string, FunctionalGroupViewModel>();
						foreach (IFunctionalGroup group in this.WrappedMap.MapItems)
						{
							FunctionalGroupViewModel childVm = new FunctionalGroupViewModel(group, this.EventAggregator);
							// Top-level group names must be unique, or Add throws
							// ArgumentException.
							_groups.Add(group.Name, childVm);

							// The map is the top of the chain; listeners on its RequestMapContext
							// receive requests from every field beneath it.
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
		/// The sender is dropped; listeners go by e.MapComponent, which names the component that
		/// first asked.
		/// </summary>
		private void _MapComponent_RequestMapContext(object sender, MapContextEventArgs e)
		{
			this.RaiseRequestMapContext(e.MapComponent, e.IsContextRequested);
		}
		#endregion Private Methods
	}
}
