/*
 * Loads peripheral families from an XML file and passes hardware refresh and connected-hardware
 * queries on to them. The constructor loads the document and hands its root to _Load, which
 * creates one PeripheralFamily per child of the Families element through XActivator.
 * RefreshHardware raises Refreshing and, unless a handler cancels it, refreshes each family in
 * list order before raising Refreshed. ConnectedHardware joins every family's connected hardware
 * into one list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DortaTor.Common;
using System.Xml.Linq;
using DortaTor.Common.Xml;
using System.Xml.Schema;

namespace DortaTor.Hardware.Peripheral
{
    /// <summary>
    /// An implementation of <see cref="IHardwareManager"/> that manages peripheral families.
    /// </summary>
    public class PeripheralManager : IHardwareManager, IHardwareFinder
    {
        // --- FIELDS --- //
        List<PeripheralFamily> _families;

        // --- EVENTS --- //
        public event System.ComponentModel.CancelEventHandler Refreshing;
        public event EventHandler Refreshed;

        // --- CONSTRUCTORS --- //
        public PeripheralManager(string xmlUri)
        {
            XDocument doc = XDocument.Load(xmlUri);
            XElement root = doc.Root;

            if (root != null)
                _Load(root);
            else
                throw new ArgumentException("XML document must provide a root element.");
        }

        // --- PROPERTIES --- //
        public List<PeripheralFamily> Families
        {
            get
            {
                // Returns the live list, so callers that add or remove families change what
                // RefreshHardware and ConnectedHardware see.
                return _families;
            }
        }

        public IEnumerable<IPeripheralHardware> ConnectedHardware
        {
            get
            {
                // A new list is built on each get, so the caller holds a snapshot of which devices
                // were connected at that moment.
                List<IPeripheralHardware> hardware = new List<IPeripheralHardware>();

                foreach (PeripheralFamily family in _families)
                {
                    hardware.AddRange(family.ConnectedHardware);
                }

                return hardware;
            }
        }
        // --- EVENT HANDLING METHODS --- //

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

        // --- PRIVATE METHODS --- //
        private void _Load(XElement elem)
        {
            // The list is created even when no Families element exists, so with no families
            // RefreshHardware still raises both events and ConnectedHardware is empty.
            _families = new List<PeripheralFamily>();

            XElement familiesElem = elem.Element("Families");
            if (familiesElem != null)
            {
                foreach (XElement platformElem in familiesElem.Elements())
                {
                    // Any exception while creating one family drops only that element and loading
                    // moves on to its siblings, so Families can hold fewer entries than there are
                    // child elements.
                    try
                    {
                        PeripheralFamily family = XActivator.CreateInstance<PeripheralFamily>(platformElem, platformElem);
                        _families.Add(family);
                    }
                    catch
                    {
                        // Just ignore the platform family that has faulty configuration
                        continue;
                    }
                }
            }

        }

        IEnumerable<IHardwareFamily> IHardwareManager.Families
        {
            get
            {
                return from f in _families select (IHardwareFamily)f;
            }
        }

        IEnumerable<IHardware> IHardwareFinder.ConnectedHardware
        {
            // Goes through the public ConnectedHardware getter, so each enumeration builds a fresh
            // snapshot.
            get { return from h in ConnectedHardware select (IHardware)h; }
        }

        /// <summary>
        /// Scans all applicable connection types (serial) to determine hardware attached to each connection.
        /// </summary>
        public void RefreshHardware()
        {
            System.ComponentModel.CancelEventArgs e = new System.ComponentModel.CancelEventArgs();

            OnRefreshing(e);
            // If one family's refresh throws, the families after it are not refreshed and
            // Refreshed is not raised.
            if (!e.Cancel)
            {
                foreach (PeripheralFamily pf in _families)
                {
                    pf.RefreshHardware();
                }
                OnRefreshed(e);
            }
        }
    }
}
