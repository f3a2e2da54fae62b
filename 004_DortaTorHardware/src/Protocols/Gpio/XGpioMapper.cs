using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using DortaTor.Common.Xml;
using DortaTor.Hardware.Ports;
using System.Xml.Schema;
using System.Reflection;

namespace DortaTor.Hardware.Protocols.Gpio
{
    /// <summary>
    /// Represents configuration of <see cref="PinGroup"/> objects defined in hardware.
    /// </summary>
    public class XGpioMapper : GpioMapper
    {
        /// <summary>
        /// Resolved once from the embedded schema's target namespace, so every element lookup in
        /// this file uses the same namespace as the schema.
        /// </summary>
        private static XNamespace _namespace;

        // Destination PinField along with coresponding source identifiers
        private List<_GpioMap> _maps;

        // Setup namespace and schema for this XML
        static XGpioMapper()
        {
            Type type = typeof(XGpioMapper);
            Assembly assembly = Assembly.GetAssembly(type);
            // A schema that fails to parse throws from the static constructor, which makes the
            // whole type unusable for the rest of the process.
            XmlSchema xsd = XmlSchema.Read(assembly.GetManifestResourceStream(type, "XGpioMapper.xsd"),
                new ValidationEventHandler((o, e) => { throw e.Exception; }));
            _namespace = xsd.TargetNamespace;
        }

        /// <summary>
        /// Instantiates a protocol based on values found in XML element.
        /// </summary>
        public XGpioMapper(XElement element, IEnumerable<IPort> ports)
        {
            XElement hardwareRefElement = element.Element(_namespace + "HardwareRef");
            XElement gpioMapsElement = element.Element(_namespace + "GpioMaps");

            // Throws a NullReferenceException when the HardwareRef element is missing, because
            // only GpioMaps is treated as optional.
            HardwareRef = new HardwareReference(
                hardwareRefElement.ReadString("FamilyID"),
                hardwareRefElement.ReadString("HardwareID")
                );

            // Without a GpioMaps element the list is empty, and MapPins then returns no pin groups
            // at all.
            if (gpioMapsElement != null)
                _maps = new List<_GpioMap>(
                   from e in gpioMapsElement.Elements(_namespace + "GpioMap")
                   select new _GpioMap(e, ports)
                   );
            else
                _maps = new List<_GpioMap>();
        }

        // Implementation for MapPins
        protected override IEnumerable<PinGroup> MapPins(IEnumerable<PinGroup> pinGroups)
        {
            // ToList forces mapping to run now and only once, because _TryMapPins changes the pin
            // groups and a lazy query would redo that on every enumeration.
            return (from pg in pinGroups where _TryMapPins(pg) select pg).ToList();
        }

        private bool _TryMapPins(PinGroup pinGroup)
        {
            int index = 0;

            // Only the first map whose ID matches is applied; any later maps with the same
            // PinGroupID are ignored.
            foreach (_GpioMap map in _maps)
                if (map.PinGroupID == pinGroup.ID)
                {
                    // Map to destination identifier
                    pinGroup.Fields.Clear();
                    // Field indices start at 0 and follow the document order of the PinMap
                    // elements.
                    foreach (IPinField pin in map.PinFields)
                        pinGroup.AddField(index++, pin);
                    return true;
                }

            // A pin group with no matching map keeps its existing fields and is dropped from the
            // result.
            return false;
        }

        /// <summary>
        /// Maps a <see cref="PinGroup"/> to physical pins.
        /// </summary>
        private class _GpioMap
        {
            // --- Fields --- //

            private string _pinGroupID;
            private List<IPinField> _pinFields;
            
            /// <summary>
            /// Instantiates a <see cref="_GpioMap"/> based on values found in XML element.
            /// </summary>
            public _GpioMap(XElement element, IEnumerable<IPort> ports)
            {
                _pinGroupID = element.ReadString("PinGroupID");
                // Pins are resolved while the XML is loaded, so an unknown port address makes the
                // whole mapper constructor fail.
                _pinFields = new List<IPinField>(
                    from e in element.Elements(XGpioMapper._namespace + "PinMap")
                    select _FindPinField(e, ports)
                    );
            }

            /// <summary>
            /// Gets the pin group identifier corresponding to this map.
            /// </summary>
            public string PinGroupID { get { return _pinGroupID; } }

            /// <summary>
            /// Gets the list of <see cref="IPinField"/> objects corresponding to hardware pins.
            /// </summary>
            public IEnumerable<IPinField> PinFields { get { return _pinFields; } }

            // Finds <see cref="IPinField"/> based on XML element source port/pin indices
            private static IPinField _FindPinField(XElement element, IEnumerable<IPort> ports)
            {
                int port = element.ReadAttribute<int>("Port", Convert.ToInt32);
                int pin = element.ReadAttribute<int>("Pin", Convert.ToInt32);

                // The first port with a matching address wins, and GetPin decides what happens
                // with an out-of-range pin index.
                foreach (IPort p in ports)
                    if (p.Address == port)
                        return p.GetPin(pin);

                throw new ArgumentException("The given port address was not found.", "portAddress");
            }
        }
    }
}
