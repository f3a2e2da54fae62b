/*
 * Builds a named map of items of one kind from a "module" element. Each item is made by the
 * injected item factory from the matching children of "module-data". Because matching uses the
 * item factory's ElementName, the same module element can feed separate maps of fields, registers
 * and functional groups.
 */
namespace DortaTor.Memory.Coda.Beta
{
    using System;
    using System.Collections.Generic;
    using System.Xml.Linq;
    using DortaTor.Memory.Factories;
    using DortaTor.Memory.Maps;

    public class CodaGenericMapFactory<TMapItem> : IMapComponentFactory<GenericMap<TMapItem>>, IXmlObjectFactory<GenericMap<TMapItem>>
        where TMapItem : IMapComponent
    {
        private const string _ELEMENT = "module";
        private const string _ATTRIBUTE_MAP_NAME = "acronym";
        private const string _ELEMENT_MAPDATA = "module-data";

        public CodaGenericMapFactory(IXmlObjectFactory<TMapItem> mapItemFactory)
        {
            this.MapItemFactory = mapItemFactory;
            this.DocumentationFactory = new CodaDocumentationFactory(_ELEMENT);
        }

        #region IGenericMapFactory<TMapItem> Members
        public IXmlObjectFactory<TMapItem> MapItemFactory { get; private set; }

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

        public GenericMap<TMapItem> GenerateObject(XElement objectElement)
        {
            List<TMapItem> mapItems = new List<TMapItem>();

            string name = (string)objectElement.Attribute(_ATTRIBUTE_MAP_NAME);

            XElement mapData = objectElement.Element(_ELEMENT_MAPDATA);
            // Without a "module-data" child the map is still created, just with no items.
            if (mapData != null)
            {
                // Only direct children whose name equals the item factory's ElementName are passed
                // on, and items keep document order. For example, with a register factory only
                // "register" children are read and "field" siblings are skipped.
                foreach (XElement element in mapData.Elements(this.MapItemFactory.ElementName))
                {
                    TMapItem mapItem = this.MapItemFactory.GenerateObject(element);
                    mapItems.Add(mapItem);
                }
            }

            var documentation = DocumentationFactory.GenerateObject(objectElement);
            return new GenericMap<TMapItem>(name, documentation, mapItems);
        }

        #endregion IXmlObjectFactory Members
    }
}
