/*
 * Builds the documentation record for a map component from optional child elements of whatever
 * element it is given. Each owning factory creates its own instance with its own element name. A
 * missing child leaves the matching text empty, and the short description is always empty.
 */
namespace DortaTor.Memory.Coda.Beta
{
    using System;
    using System.Xml.Linq;
    using DortaTor.Memory.Factories;

    public class CodaDocumentationFactory : IXmlObjectFactory<MapComponentDocumentation>
    {
        private const string _ELEMENT_DISPLAY_NAME = "description";
        private const string _ELEMENT_EXT_DESC = "documentation";
        private const string _ELEMENT_INT_DESC = "note";

        /// <summary>
        /// The name only sets ElementName. GenerateObject does not check it against the element it
        /// receives.
        /// </summary>
        public CodaDocumentationFactory(string elementName)
        {
            ElementName = elementName;
        }

        #region IXmlObjectFactory<MapComponentDocumentation> Members

        public string ElementName { get; private set; }

        public MapComponentDocumentation GenerateObject(XElement objectElement)
        {
            string displayName = string.Empty;
            string shortDescription = string.Empty;
            string description = string.Empty;
            string notes = string.Empty;

            XElement displayNameElement = objectElement.Element(_ELEMENT_DISPLAY_NAME);
            if (displayNameElement != null)
            {
                displayName = displayNameElement.Value;
            }

            XElement extDescElement = objectElement.Element(_ELEMENT_EXT_DESC);
            if (extDescElement != null)
            {
                // XElement.Value joins the text of all descendants, so a "note" nested inside
                // "documentation" appears both in the description and, below, in the notes.
                description = extDescElement.Value;

                XElement intDescElement = extDescElement.Element(_ELEMENT_INT_DESC);
                if (intDescElement != null)
                {
                    notes = intDescElement.Value;
                }
            }

            return new MapComponentDocumentation(displayName, shortDescription, description, notes);
        }

        #endregion IXmlObjectFactory<MapComponentDocumentation> Members
    }
}
