using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using Microsoft.Practices.Prism.Events;
using Microsoft.Practices.Prism.ViewModel;

namespace DortaTor.Memory.Wpf.ViewModels
{
    /// <summary>
    /// View model for a map component.
    /// </summary>
    public abstract class MapComponentViewModelBase : IMapComponent, INotifyPropertyChanged
    {
        #region Events

        /// <summary>
        /// Request the map context.
        /// </summary>
        public event EventHandler<MapContextEventArgs> RequestMapContext; 

        #endregion


        #region Properties

        /// <summary>
        /// Gets the event aggregator.
        /// </summary>
        public IEventAggregator EventAggregator { get; private set; } 

        /// <summary>
        /// Gets the map component.
        /// </summary>
        public IMapComponent MapComponent { get; private set; }
        
        /// <summary>
        /// Gets the display name.
        /// </summary>
        public string DisplayName { get; private set; }

        #endregion


        #region Construction

        protected MapComponentViewModelBase(IMapComponent mapComponent, IEventAggregator eventAggregator)
        {
            MapComponent = mapComponent;
            EventAggregator = eventAggregator;
            // A display name that is empty or only whitespace falls back to Name. The wrapped
            // component, its Documentation and its DisplayName must not be null, or construction
            // throws.
            if (MapComponent.Documentation.DisplayName.Trim().Equals(String.Empty))
            {
                DisplayName = MapComponent.Name;
            }
            else
            {
                DisplayName = MapComponent.Documentation.DisplayName;
            }

            // Runs after either source is chosen, so both get underscores turned into spaces; for
            // example "RX_FIFO_LEVEL" becomes "RX FIFO LEVEL". A documented name is kept
            // untrimmed.
            DisplayName = DisplayName.Replace("_", " ");
        } 

        #endregion


        #region Methods

        /// <summary>
        /// Notifies the component that one of its properties has changed.
        /// </summary>
        /// <param name="propertyName">The name of the property.</param>
        protected virtual void NotifyPropertyChanged(String propertyName)
        {
            // Raises nothing when no handler is attached.
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        } 

        /// <summary>
        /// Raises the request map context event.
        /// </summary>
        /// <param name="mapComponent">The current map component.</param>
        /// <param name="isContextRequested">True if the context is requested.</param>
        protected virtual void RaiseRequestMapContext(IMapComponent mapComponent, bool isContextRequested)
        {
            // With no subscriber the request is dropped and no context is supplied.
            if (RequestMapContext != null)
            {
                RequestMapContext(this, new MapContextEventArgs(mapComponent, isContextRequested));
            }
        } 

        #endregion


        #region INotifyPropertyChanged

        /// <summary>
        /// Occurs when a property value has changed.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        #endregion


        #region IMapComponent

        /// <summary>
        /// Gets the name of the node.
        /// </summary>
        public string Name
        {
            // Delegates to the wrapped component, so this view model can stand in for it wherever
            // an IMapComponent is expected.
            get { return MapComponent.Name; }
        }

        /// <summary>
        /// Gets the documentation.
        /// </summary>
        public MapComponentDocumentation Documentation
        {
            get { return MapComponent.Documentation; }
        }

        /// <summary>
        /// Explicit implementation, so the child components are only reachable through an
        /// IMapComponent reference.
        /// </summary>
        IEnumerable<IMapComponent> IMapComponent.Components
        {
            get { return MapComponent.Components; }
        }
 
        #endregion
    }
}
