using System;
using System.Collections.Generic;
using System.Linq;

namespace DortaTor.Hardware.Peripheral
{
    /// <summary>
    /// Represents peripheral hardware that connects to the host with serial communication.
    /// </summary>
    /// <remarks>
    /// Peripheral hardware connects to platform hardware in a one-to-one fashion.
    /// </remarks>
    public abstract class PeripheralFamily : IHardwareFamily, IHardwareFinder
    {
        // --- Fields --- //
        private List<IHardwareInfo> _hardwareInfoList;
        /// <summary>
        /// ConnectedHardware returns this same list without copying it, so Refresh implementations
        /// that change it are seen at once by callers.
        /// </summary>
        private List<IPeripheralHardware> _connectedList;
        private PeripheralFamilyInfo _familyInfo;
        
        // --- Events --- //

        public event System.ComponentModel.CancelEventHandler Refreshing;
        /// <summary>
        /// Refreshing and Refreshed are raised from RefreshHardware, not from Refresh, so calling
        /// Refresh directly raises neither event.
        /// </summary>
        public event EventHandler Refreshed;

        /// <summary>
        /// Re-evaluates hardware connectivity.
        /// </summary>
        protected internal abstract void Refresh();

        // --- Constructors --- //

        protected PeripheralFamily(PeripheralFamilyInfo familyInfo)
        {
            _familyInfo = familyInfo;
            _hardwareInfoList = new List<IHardwareInfo>();
            _connectedList = new List<IPeripheralHardware>();
        }

        // --- Properties --- //

        /// <summary>
        /// Gets family information for the platform family.
        /// </summary>
        public PeripheralFamilyInfo FamilyInfo
        {
            get { return _familyInfo; }
        }

        /// <summary>
        /// Gets a list of all detectable hardware for this platform family.
        /// </summary>
        protected List<IHardwareInfo> HardwareInfoList { get { return _hardwareInfoList; } }

        /// <summary>
        /// Gets the list of peripheral hardware connected through a one-to-one physical connection.
        /// </summary>
        public IEnumerable<IPeripheralHardware> ConnectedHardware
        {
            get { return _connectedList; }
        }

        /// <summary>
        /// Gets a list of peripheral hardware connected through a one-to-one physical connection.
        /// </summary>
        protected List<IPeripheralHardware> ConnectedList { get { return _connectedList; } }

        // --- Event Handling Methods --- //

        /// <summary>
        /// Raises the Refreshing event indicated re-detection is about to take place.
        /// </summary>
        protected void OnRefreshing(System.ComponentModel.CancelEventArgs e)
        {
            if (Refreshing != null)
                Refreshing(this, e);
        }

        /// <summary>
        /// Raises the Refreshed event indicating re-detection is complete.
        /// </summary>
        protected void OnRefreshed(EventArgs e)
        {
            if (Refreshed != null)
                Refreshed(this, e);
        }

        // --- IHardwareFamily Members --- //

        IHardwareFamilyInfo IHardwareFamily.FamilyInfo
        {
            get { return this.FamilyInfo; }
        }

        /// <summary>
        /// Gets information on all detectable hardware for this family.
        /// </summary>
        public IEnumerable<IHardwareInfo> AllHardwareInfo
        {
            get { return _hardwareInfoList; }
        }

        // --- IHardwareFinder Members --- //

        IEnumerable<IHardware> IHardwareFinder.ConnectedHardware
        {
            // The query is lazy and reads the live list, so a later Refresh shows up through an
            // enumerable obtained earlier.
            get { return from h in _connectedList select (IHardware)h; }
        }

        /// <summary>
        /// Scans all applicable connection types (serial) to determine hardware attached to each connection.
        /// </summary>
        public void RefreshHardware()
        {
            // Any Refreshing handler can set Cancel to skip both Refresh and the Refreshed event.
            System.ComponentModel.CancelEventArgs e = new System.ComponentModel.CancelEventArgs();
            
            OnRefreshing(e);
            if (!e.Cancel)
            {
                Refresh();
                // The CancelEventArgs object is reused as the EventArgs for Refreshed.
                OnRefreshed(e);
            }
        }
    }
}
