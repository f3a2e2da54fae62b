/*
 * Builds one register from a "register" element. The register has a hex address, a width,
 * documentation and a zeroed-size BitVector. For each "fieldPointer" child it creates a BitSlice,
 * places it in the register and hands the same slice object to the named bit field. That sharing
 * ties register bits to field bits, which is why BitFieldMap must be set before GenerateObject.
 */
namespace DortaTor.Memory.Coda.Beta
{
    using System;
    using System.Xml.Linq;
    using DortaTor.Common;
    using DortaTor.Memory.Factories;
    using DortaTor.Memory.Maps;

    public class CodaRegisterFactory : IMapComponentFactory<Register>, IXmlObjectFactory<Register>, IBitFieldDependentFactory<Register>
    {
        #region Private Fields
        private const string _ELEMENT = "register";
        private const string _ATTRIBUTE_NAME = "acronym";
        private const string _ELEMENT_ADDRESS = "address";
        private const string _ELEMENT_LENGTH = "width";

        private const string _ELEMENT_FIELD_PTR = "fieldPointer";
        private const string _ATTRIBUTE_FIELD_PTR_NAME = "mappedToBitfield";
        private const string _ELEMENT_FIELD_PTR_LENGTH = "width";
        private const string _ELEMENT_FIELD_PTR_REG_OFFSET = "regStartOffset";
        private const string _ELEMENT_FIELD_PTR_FIELD_OFFSET = "bitStartOffset";
        #endregion Private Fields

        #region Constructors

        public CodaRegisterFactory()
        {
            this.DocumentationFactory = new CodaDocumentationFactory(_ELEMENT);
            // It stays null until assigned. Any "fieldPointer" would then throw when the bit field
            // map is scanned.
            this.BitFieldMap = null;
        }

        #endregion Constructors

        #region IRegisterFactory Members

        private void _GenerateBitSlices(XElement registerElement, Register register)
        {
            foreach (var bitslice in registerElement.Elements(_ELEMENT_FIELD_PTR))
            {
                _GenerateBitSlice(bitslice, register);
            }
        }

        /// <summary>
        /// The slice is added to the register even when no bit field has the pointer's name. In
        /// that case it belongs to the register only and keeps its default accessibility.
        /// </summary>
        private void _GenerateBitSlice(XElement pointerElement, Register register)
        {
            string fieldName = (string)pointerElement.Attribute(_ATTRIBUTE_FIELD_PTR_NAME);

            XElement lengthElement = pointerElement.Element(_ELEMENT_FIELD_PTR_LENGTH);
            XElement regOffsetElement = pointerElement.Element(_ELEMENT_FIELD_PTR_REG_OFFSET);
            XElement fieldOffsetElement = pointerElement.Element(_ELEMENT_FIELD_PTR_FIELD_OFFSET);

            // All three pointer values are decimal and required; a missing child element throws on
            // .Value.
            int length = Convert.ToInt32(lengthElement.Value);
            int registerOffset = Convert.ToInt32(regOffsetElement.Value);
            int bitfieldOffset = Convert.ToInt32(fieldOffsetElement.Value);

            // One slice object goes into both the register and the bit field. For example, width 4
            // with regStartOffset 8 and bitStartOffset 0 puts a 4-wide slice at offset 8 in the
            // register and at offset 0 in the field.
            BitSlice bitslice = new BitSlice(length);
            register.AddSlice(bitslice, registerOffset);

            foreach (BitField bitfield in BitFieldMap.MapItems)
            {
                if (bitfield.Name.Equals(fieldName))
                {
                    bitfield.AddSlice(bitslice, bitfieldOffset);
                    // Accessibility is copied from the field's IsSoftwareDefined. Only the first
                    // field with a matching name gets the slice, because the method returns here.
                    bitslice.isSoftwareAccessible = bitfield.Implementation.IsSoftwareDefined;
                    return;
                }
            }
        }
        #endregion IRegisterFactory Members

        #region IMapComponentFactory<Register> Members
        public IXmlObjectFactory<MapComponentDocumentation> DocumentationFactory { get; private set; }
        #endregion

        #region IBitFieldDependentFactory<Register> Members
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

        public Register GenerateObject(XElement objectElement)
        {
            string name = (string)objectElement.Attribute(_ATTRIBUTE_NAME);
            XElement addressElement = objectElement.Element(_ELEMENT_ADDRESS);
            XElement lengthElement = objectElement.Element(_ELEMENT_LENGTH);

            // The address is parsed as base 16, so "1F" gives 31. Convert also accepts a leading
            // "0x". The width below is plain decimal.
            int address = Convert.ToInt32(addressElement.Value, 16);
            int length = Convert.ToInt32(lengthElement.Value);

            MapComponentDocumentation documentation = DocumentationFactory.GenerateObject(objectElement);
            Register register = new Register(name, documentation, address, new BitVector(length));

            _GenerateBitSlices(objectElement, register);

            return register;
        }

        #endregion IXmlObjectFactory Members
    }
}
