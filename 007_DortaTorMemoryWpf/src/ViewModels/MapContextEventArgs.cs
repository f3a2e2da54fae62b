using System;

namespace DortaTor.Memory.Wpf.ViewModels
{
	/// <summary>
	/// This class defines the custom <see cref="EventArgs"/> for the <see cref="MapComponentViewModelBase.RequestMapContext"/> event.
	/// </summary>
	public class MapContextEventArgs : EventArgs
	{
		#region Public Constructors

		/// <summary>
		/// Initializes a new instance of the <see cref="MapContextEventArgs"/> class.
		/// </summary>
		/// <param name="mapComponent">The requesting map component.</param>
		/// <param name="isContextRequested">Whether context is requested.</param>
		public MapContextEventArgs(IMapComponent mapComponent, bool isContextRequested)
		{
			// Both values are set only here and are read-only afterwards.
			this.MapComponent = mapComponent;
			// True when the component gained focus and wants its context shown; false when it gave
			// focus up.
			this.IsContextRequested = isContextRequested;
		}
		#endregion Public Constructors

		#region Public Properties

		/// <summary>
		/// Gets a value indicating whether context is requested.
		/// </summary>
		public bool IsContextRequested { get; private set; }

		/// <summary>
		/// Gets the requesting <see cref="IMapComponent"/>.
		/// </summary>
		public IMapComponent MapComponent { get; private set; }
		#endregion Public Properties
	}
}
