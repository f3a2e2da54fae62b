namespace DortaTor.Memory.Coda.Beta
{
    using System;
    using System.Xml.Linq;
    using DortaTor.Common;
    using DortaTor.Memory.BitFields;
    using DortaTor.Memory.Factories;

    /// <summary>
    /// Factory for the coda bit field.
    /// </summary>
    public class CodaBitFieldFactory : IMapComponentFactory<BitField>, IXmlObjectFactory<BitField>
    {
        #region Private Fields

        private const string _ELEMENT = "field";
        private const string _ELEMENT_LENGTH = "width";
        private const string _ATTRIBUTE_NAME = "acronym";

        #endregion Private Fields

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref = "CodaBitFieldFactory" /> class.
        /// </summary>
        public CodaBitFieldFactory()
            : this(new CodaBitImplementationFactory(), new CodaBitFieldUISettingsFactory())
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref = "CodaBitFieldFactory" /> class.
        /// </summary>
        /// <param name = "implementationFactory">The implementation factory.</param>
        /// <param name = "uiSettingsFactory">The UI settings factory.</param>
        public CodaBitFieldFactory(IXmlObjectFactory<BitImplementation> implementationFactory,
                                   IXmlObjectFactory<BitFieldUISettings> uiSettingsFactory)
        {
            // The factories are stored as given and not checked, so a null one fails only when
            // GenerateObject first uses it.
            this.ImplementationFactory = implementationFactory;
            this.UISettingsFactory = uiSettingsFactory;
            // Documentation is always read by the CODA factory and cannot be injected.
            this.DocumentationFactory = new CodaDocumentationFactory(_ELEMENT);
        }

        #endregion Constructors

        #region IBitFieldFactory Members

        /// <summary>
        /// Gets the implementation factory.
        /// </summary>
        /// <value>The implementation factory.</value>
        public IXmlObjectFactory<BitImplementation> ImplementationFactory { get; private set; }

        public IXmlObjectFactory<BitFieldUISettings> UISettingsFactory { get; private set; }

        public IXmlObjectFactory<MapComponentDocumentation> DocumentationFactory { get; private set; }

        #endregion IBitFieldFactory Members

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

        /// <summary>
        /// Builds a BitField from one "field" element. The name comes from "acronym" and the width
        /// from the decimal "width" element. The same element goes to the documentation,
        /// implementation and UI factories, so it must carry every child that each of them
        /// requires. The width is parsed again by those factories, so it must be a valid decimal.
        /// </summary>
        public BitField GenerateObject(XElement objectElement)
        {
            string name = (string)objectElement.Attribute(_ATTRIBUTE_NAME);
            int length = Convert.ToInt32(objectElement.Element(_ELEMENT_LENGTH).Value);

            MapComponentDocumentation documentation = this.DocumentationFactory.GenerateObject(objectElement);

            BitImplementation implementation = this.ImplementationFactory.GenerateObject(objectElement);

            BitFieldUISettings uiSettings = this.UISettingsFactory.GenerateObject(objectElement);

            return new BitField(name, documentation, length, implementation, uiSettings);
        }

        #endregion IXmlObjectFactory Members
    }
}
