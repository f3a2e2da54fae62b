/*
 * Assembles a complete memory map from one "module" element in a fixed order. Bit fields come
 * first. Registers are built next and attach shared bit slices to those fields, so the register
 * factory needs the bit field map beforehand. Then default data is written, the bit field map goes
 * through a remover, and functional groups are resolved against what remains before a hierarchy
 * builder links them.
 */
namespace DortaTor.Memory.Coda.Beta
{
    using System;
    using System.Xml.Linq;
    using DortaTor.Memory.Factories;
    using DortaTor.Memory.Maps;

    public class CodaMemoryMapFactory : IMapComponentFactory<MemoryMap>, IXmlObjectFactory<MemoryMap>
    {
        private const string _ELEMENT = "module";
        private const string _ATTRIBUTE_MAP_NAME = "acronym";
        private const string _ELEMENT_DISPLAY_NAME = "description";

        public CodaMemoryMapFactory()
        {
            this.BitFieldFactory = new CodaBitFieldFactory();
            this.RegisterFactory = new CodaRegisterFactory();
            this.FunctionalGroupFactory = new CodaFunctionalGroupFactory();
            this.DocumentationFactory = new CodaDocumentationFactory(_ELEMENT);
        }

        #region IMemoryMapFactory Members
        public IXmlObjectFactory<BitField> BitFieldFactory { get; private set; }

        public IBitFieldDependentFactory<Register> RegisterFactory { get; private set; }

        public IBitFieldDependentFactory<IFunctionalGroup> FunctionalGroupFactory { get; private set; }
        #endregion

        private static void _ApplyDefaultData(GenericMap<BitField> bitFieldMap)
        {
            #region Apply All the Default Data
            foreach (BitField bitfield in bitFieldMap.MapItems)
            {
                // The test relies on BitVector's explicit conversion to bool; fields whose default
                // data converts to false get no write.
                if ((bool)bitfield.Implementation.DefaultData)
                {
                    // Any exception from one field is swallowed, so the remaining fields still
                    // receive their defaults.
                    try
                    {
                        // Setting this to use the default data will send the write to the engine
                        bitfield.Data = bitfield.Implementation.DefaultData;
                    }
                    catch(Exception)
                    {
                        // Do nothing.
                    }
                }
            }
            #endregion Apply All the Default Data
        }

        #region IMemoryMapFactory
        public IXmlObjectFactory<MapComponentDocumentation> DocumentationFactory { get; private set; }
        #endregion

        #region IXmlObject Members

        /// <summary> Name of the element. </summary>
        /// <value> The name of the element. </value>
        public string ElementName
        {
            get
            {
                return _ELEMENT;
            }
        }

        #endregion

        #region IXmlObjectFactory Members

        public MemoryMap GenerateObject(XElement objectElement)
        {
            string name = (string)objectElement.Attribute(_ATTRIBUTE_MAP_NAME);

            CodaGenericMapFactory<BitField> BitfieldMapFactory = new CodaGenericMapFactory<BitField>(BitFieldFactory);
            CodaGenericMapFactory<Register> RegisterMapFactory = new CodaGenericMapFactory<Register>(RegisterFactory);
            CodaGenericMapFactory<IFunctionalGroup> FGMapFactory = new CodaGenericMapFactory<IFunctionalGroup>(FunctionalGroupFactory);

            var bitFieldMap = BitfieldMapFactory.GenerateObject(objectElement);
            // This must be set before the register map is built, because each register resolves
            // its field pointers by scanning this map.
            this.RegisterFactory.BitFieldMap = bitFieldMap;

            var registerMap = RegisterMapFactory.GenerateObject(objectElement);

            // This runs after registers exist, so the bit fields already share their slices with
            // registers when the defaults are written.
            _ApplyDefaultData(bitFieldMap);

            #region Clean up BitMap
            // The predicate picks out bit fields whose implementation is not software defined.
            BitFieldRemover remover = new BitFieldRemover(bf => bf.Implementation.IsSoftwareDefined == false);
            bitFieldMap.ModifyMap(remover);
            #endregion Clean up BitMap

            // The groups get the map as it stands after the remover, so they resolve pointers
            // against that modified set.
            FunctionalGroupFactory.BitFieldMap = bitFieldMap;

            var FGMap = FGMapFactory.GenerateObject(objectElement);

            var documentation = DocumentationFactory.GenerateObject(objectElement);

            // The groups were built with only child names; this step runs on the finished group
            // map, where every group can be found.
            FGMap.ModifyMap(new FunctionalMapHierarchyBuilder());
            return new MemoryMap(name, documentation, bitFieldMap, registerMap, FGMap);

        }

        #endregion IXmlObjectFactory Members
    }
}
