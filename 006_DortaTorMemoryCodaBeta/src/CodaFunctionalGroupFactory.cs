/*
 * Builds one functional group from a "functionalGroup" element. Layout settings come from optional
 * attributes and documentation comes from the shared documentation factory. Each "groupBitfield"
 * pointer is resolved by acronym against BitFieldMap, which must be assigned before GenerateObject
 * runs. Child groups are kept only as names inside the returned FunctionalGroupHandler, for a
 * later pass over the whole group map to link.
 */
namespace DortaTor.Memory.Coda.Beta
{
    using System;
    using System.Collections.Generic;
    using System.Xml.Linq;
    using DortaTor.Memory.Factories;
    using DortaTor.Memory.Maps;

    public class CodaFunctionalGroupFactory : IMapComponentFactory<IFunctionalGroup>, IXmlObjectFactory<IFunctionalGroup>, IBitFieldDependentFactory<IFunctionalGroup>
    {
        #region Private Fields
        private const string _ELEMENT = "functionalGroup";
        private const string _ATTRIBUTE_NAME = "acronym";
        private const string _LAYOUT_NAME = "layout";
        private const string _MAX_WIDTH_NAME = "width";
        private const string _MAX_HEIGHT_NAME = "height";
        private const string _IS_TABBED_NAME = "tabbed";

        private const string _ELEMENT_FIELD_PTR = "groupBitfield";
        private const string _ELEMENT_GROUP_PTR = "containsFunctionalGroup";
        private const string _ATTRIBUTE_PTR_NAME = "acronym";
        #endregion Private Fields

        #region Constructors

        public CodaFunctionalGroupFactory()
        {
            this.DocumentationFactory = new CodaDocumentationFactory(_ELEMENT);
            // It stays null until a caller assigns it. With any "groupBitfield" child present,
            // _GetBitField would then throw a NullReferenceException while scanning MapItems.
            this.BitFieldMap = null;
        }

        #endregion Constructors

        #region IFunctionalGroupFactory Members

        /// <summary>
        /// Collects the acronym of each "containsFunctionalGroup" child in document order. A child
        /// without that attribute adds null, and duplicates are kept.
        /// </summary>
        private IEnumerable<string> _LoadGroupNames(XElement functionalGroupElement)
        {
            List<string> groupNames = new List<string>();
            foreach (XElement groupElement in functionalGroupElement.Elements(_ELEMENT_GROUP_PTR))
            {
                string name = (string)groupElement.Attribute(_ATTRIBUTE_PTR_NAME);
                groupNames.Add(name);
            }
            return groupNames;
        }

        #endregion IFunctionalGroupFactory Members

        #region IBitFieldDependentFactory<FunctionalGroup> Members


        public IXmlObjectFactory<MapComponentDocumentation> DocumentationFactory { get; private set; }

        /// <summary>
        /// Pointers whose acronym matches no bit field in BitFieldMap are dropped, so the group can
        /// end up with fewer fields than it has pointers.
        /// </summary>
        private IEnumerable<BitField> _GetBitFields(XElement functionalGroupElement)
        {
            List<BitField> subBitFields = new List<BitField>();
            foreach (XElement bitFieldElement in functionalGroupElement.Elements(_ELEMENT_FIELD_PTR))
            {
                var bf = _GetBitField(bitFieldElement);
                if (bf != null)
                {
                    subBitFields.Add(bf);
                }
            }
            return subBitFields;
        }

        /// <summary>
        /// A linear scan with no early exit, so if several bit fields share a name, the last one in
        /// map order is returned. The register factory instead takes the first match.
        /// </summary>
        private BitField _GetBitField(XElement pointerElement)
        {
            BitField subBitField = null;
            string name = (string)pointerElement.Attribute(_ATTRIBUTE_NAME);

            foreach (BitField bitfield in this.BitFieldMap.MapItems)
            {
                if (bitfield.Name.Equals(name))
                {
                    subBitField = bitfield;
                }
            }
            return subBitField;
        }

        public GenericMap<BitField> BitFieldMap { get; set; }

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

        public IFunctionalGroup GenerateObject(XElement objectElement)
        {
            // Required Properties
            string name = (string)objectElement.Attribute(_ATTRIBUTE_NAME);

            // Optional Properties
            var attribute = objectElement.Attribute(_LAYOUT_NAME);
            // Every layout attribute is optional: layout defaults to "vertical", width and height
            // to -1, and tabbed to false. The explicit XAttribute casts parse through XmlConvert,
            // so a malformed width, height or tabbed value throws.
            string layout = attribute != null ? (string)attribute : "vertical";

            attribute = objectElement.Attribute(_MAX_WIDTH_NAME);
            double maximumWidth = attribute != null ? (double)attribute : -1;

            attribute = objectElement.Attribute(_MAX_HEIGHT_NAME);
            double maximumHeight = attribute != null ? (double)attribute : -1;

            attribute = objectElement.Attribute(_IS_TABBED_NAME);
            bool isTabbed = attribute != null ? (bool)attribute : false;

            MapComponentDocumentation documentation = this.DocumentationFactory.GenerateObject(objectElement);

            IEnumerable<BitField> BitFields = _GetBitFields(objectElement);

            IEnumerable<string> groupNames = this._LoadGroupNames(objectElement);

            // The group gets its resolved bit fields now. The handler carries the child group
            // names for the hierarchy step that runs after the whole group map is built.
            return new FunctionalGroupHandler(new FunctionalGroup(name, documentation, layout, maximumWidth, maximumHeight, isTabbed, BitFields), groupNames);
        }

        #endregion IXmlObjectFactory Members
    }
}
