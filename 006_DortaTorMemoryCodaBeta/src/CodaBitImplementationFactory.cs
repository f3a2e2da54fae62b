namespace DortaTor.Memory.Coda.Beta
{
    using System;
    using System.Xml.Linq;
    using DortaTor.Common;
    using DortaTor.Memory.Factories;

    /// <summary> A factory for creating CODA BitImplementations. </summary>
    /// <seealso cref="T:DortaTor.Memory.Factories.IXmlObjectFactory{BitImplementation}" />
    public class CodaBitImplementationFactory : IXmlObjectFactory<BitImplementation>
    {
        private const string _ELEMENT = "field";
        private const string _ATTRIBUTE_TYPE = "bitfieldType";
        private const string _ELEMENT_LENGTH = "width";
        private const string _ELEMENT_ENUM = "enum";
        private const string _ATTRIBUTE_DEFAULT = "default";
        private const string _ATTRIBUTE_FORMAT = "format";
        private const string _TYPE_HW = "HW";
        private const string _ELEMENT_ACCESS = "access";
        private const string _ATTRIBUTE_ACCESS_MODE = "mode";
        private const string _ATTRIBUTE_VISIBILITY = "visibility";
        private const string _PUBLIC_VISIBILITY = "Public";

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
        /// Reads one "field" element into its default value, access mode, visibility and hardware
        /// flag, set only for type "HW", the fields the chip really has (the ones the map keeps). A
        /// missing "bitfieldType" attribute casts to null, so the Equals call below throws.
        /// </summary>
        public BitImplementation GenerateObject(XElement objectElement)
        {
            string fieldType = (string)objectElement.Attribute(_ATTRIBUTE_TYPE);
            // Only the exact, case-sensitive text "Public" makes the field visible. A missing
            // attribute gives false.
            bool isVisible = (string)objectElement.Attribute(_ATTRIBUTE_VISIBILITY) == _PUBLIC_VISIBILITY;
            bool isHardwareOnly = fieldType.Equals(_TYPE_HW);

            BitVector defaultData = _GetDefaultData(objectElement);

            BitFieldAccessType accessType = _GetAccessType(objectElement);

            return new BitImplementation(defaultData, isHardwareOnly, accessType, isVisible);
        }

        #endregion IXmlObjectFactory Members

        #region Private Methods

        /// <summary> Gets the default data. </summary>
        /// <param name="fieldElement"> The field element. </param>
        /// <returns> The default data. </returns>
        private BitVector _GetDefaultData(XElement fieldElement)
        {
            BitVector defaultData;

            XElement lengthElement = fieldElement.Element(_ELEMENT_LENGTH);
            XElement enumElement = fieldElement.Element(_ELEMENT_ENUM);

            // The "width" and "enum" children are required. If either is missing, the Value or
            // Attribute call throws NullReferenceException.
            int length = Convert.ToInt32(lengthElement.Value);
            string format = (string)enumElement.Attribute(_ATTRIBUTE_FORMAT);
            string defaultString = (string)enumElement.Attribute(_ATTRIBUTE_DEFAULT);

            // Only the exact format "x" reads the default as hexadecimal, and every other format
            // reads it as binary. Either way the value is sized to the field width, e.g. "1F" with
            // width 8. A missing format attribute throws here.
            if (format.Equals("x"))
            {
                defaultData = BitVector.Parse(defaultString, 16, length);
            }
            else
            {
                defaultData = BitVector.Parse(defaultString, 2, length);
            }

            return defaultData;
        }

        /// <summary>
        /// Maps "RW", "R" and "W" to their access types. Any other mode, including a missing
        /// attribute, falls back to ReadWrite. A missing "access" element throws.
        /// </summary>
        private BitFieldAccessType _GetAccessType(XElement fieldElement)
        {
            BitFieldAccessType accessType;

            XElement accessElement = fieldElement.Element(_ELEMENT_ACCESS);
            string accessMode = (string)accessElement.Attribute(_ATTRIBUTE_ACCESS_MODE);
            switch (accessMode)
            {
                case "RW":
                {
                    accessType = BitFieldAccessType.ReadWrite;
                    break;
                }
                case "R":
                {
                    accessType = BitFieldAccessType.ReadOnly;
                    break;
                }
                case "W":
                {
                    accessType = BitFieldAccessType.WriteOnly;
                    break;
                }
                default:
                {
                    accessType = BitFieldAccessType.ReadWrite;
                    break;
                }
            }

            return accessType;
        }

        #endregion Private Methods
    }
}
