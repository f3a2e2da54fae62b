namespace DortaTor.Memory.Coda.Beta
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Xml.Linq;
    using DortaTor.Memory.BitFields;
    using DortaTor.Memory.Factories;

    /// <summary>
    /// Builds the UI settings of a field from its "UISettings" child. The setting kind depends on
    /// the width first and on "uiFormat" second.
    /// </summary>
    public class CodaBitFieldUISettingsFactory : IXmlObjectFactory<BitFieldUISettings>
    {
        #region Private Fields

        // Bitfield xml element names, texttype names, attribute names and static values
        private const string _ELEMENT = "field";
        private const string _ELEMENT_LENGTH = "width";
        private const string _ELEMENT_ENUM = "enum";

        // All bitfield ui settings go under this sub-element
        private const string _ELEMENT_UI_SETTINGS = "UISettings";
        private const string _ATTRIBUTE_UI_TYPE = "uiFormat";
        private const string _ATTRIBUTE_UI_CONTROL_TYPE = "widget";
        private const string _ELEMENT_TOOL_TIP = "toolTip";
        private const string _UI_CONTROL_TYPE_BUTTON = "BUTTON";
        private const string _UI_CONTROL_TYPE_CHECK_BOX = "CHECK_BOX";
        private const string _UI_CONTROL_TYPE_COMBO_BOX = "COMBO_BOX";
        private const string _UI_CONTROL_TYPE_TEXT_BOX = "TEXT_FIELD";
        private const string _UI_CONTROL_TYPE_RADIO_BUTTON = "RADIO_BUTTON";

        // Boolean specific elements
        private const string _ELEMENT_POLARITY = "polarity";
        private const string _ELEMENT_ITEM = "literal";
        private const string _ATTRIBUTE_ITEM_VALUE = "value";
        private const string _ATTRIBUTE_DATA_FORMAT = "dataFormat";
        private const string _ELEMENT_UNITS = "units";
        private const string _ELEMENT_SCALE = "scale";
        private const string _ELEMENT_OFFSET = "offset";
        private const string _ELEMENT_MAX_VALUE = "maxValue";
        private const string _ELEMENT_MIN_VALUE = "minValue";
        private const string _ELEMENT_INC_VALUE = "incrementValue";
        private const string _UI_TYPE_BOOLEAN = "BOOLEAN";
        private const string _UI_TYPE_ENUM = "ENUMERATION";
        private const string _UI_TYPE_RANGE = "RANGE";
        private const string _ACTIVE_LOW = "ACTIVE_LOW";
        private const string _SIGNED = "SIGNED";

        /// <summary>
        /// Fields at least this wide skip the Boolean, enumeration and range settings.
        /// </summary>
        private const int _EXTENDED_MIN_SIZE = 64;
        #endregion Private Fields

        #region Private Methods
        #region UI Settings Loaders

        /// <summary>
        /// Determines the control type from the UiSettings element.
        /// </summary>
        /// <param name="uiSettingsElement">The ui settings element.</param>
        /// <returns>A BitFieldUIControlType.</returns>
        private BitFieldUIControlType _GetControlType(XElement uiSettingsElement)
        {
            BitFieldUIControlType controlType;

            // A missing or unknown "widget" attribute gives control type None.
            switch ((string)uiSettingsElement.Attribute(_ATTRIBUTE_UI_CONTROL_TYPE))
            {
                case _UI_CONTROL_TYPE_BUTTON:
                    {
                        controlType = BitFieldUIControlType.Button;
                        break;
                    }
                case _UI_CONTROL_TYPE_CHECK_BOX:
                    {
                        controlType = BitFieldUIControlType.CheckBox;
                        break;
                    }
                case _UI_CONTROL_TYPE_COMBO_BOX:
                    {
                        controlType = BitFieldUIControlType.ComboBox;
                        break;
                    }
                case _UI_CONTROL_TYPE_TEXT_BOX:
                    {
                        controlType = BitFieldUIControlType.TextBox;
                        break;
                    }
                // Radio-button fields get the combo-box control type.
                case _UI_CONTROL_TYPE_RADIO_BUTTON:
                    {
                        controlType = BitFieldUIControlType.ComboBox;
                        break;
                    }
                default:
                    {
                        controlType = BitFieldUIControlType.None;
                        break;
                    }
            }

            return controlType;
        }

        /// <summary>
        /// Loads the type of the bit field UI settings that the user selected.
        /// </summary>
        /// <param name="fieldElement">The field element.</param>
        /// <param name="uiType">Type of the ui.</param>
        /// <param name="length">The length of the bitfield.</param>
        /// <param name="controlType">Type of the control.</param>
        /// <param name="toolTip">The tool tip.</param>
        /// <returns>A BitFieldUISettings.</returns>
        private BitFieldUISettings _LoadBitFieldUISettings(XElement fieldElement, string uiType, int length, BitFieldUIControlType controlType, string toolTip)
        {
            BitFieldUISettings uiSettings;

            // Bitfields of 64 bits or more are always handled as strings
            if (length >= _EXTENDED_MIN_SIZE)
            {
                uiSettings = _LoadStringUISettings(fieldElement, length, controlType, toolTip);
            }
            else if (uiType.Equals(_UI_TYPE_BOOLEAN))
            {
                uiSettings = _LoadBooleanUISettings(fieldElement, length, controlType, toolTip);
            }
            else if (uiType.Equals(_UI_TYPE_ENUM))
            {
                uiSettings = _LoadEnumUISettings(fieldElement, length, controlType, toolTip);
            }
            else if (uiType.Equals(_UI_TYPE_RANGE))
            {
                uiSettings = _LoadRangeUISettings(fieldElement, length, controlType, toolTip);
            }
            else
            {
                uiSettings = _LoadStringUISettings(fieldElement, length, controlType, toolTip);
            }

            return uiSettings;
        }

        /// <summary>
        /// Loads the type of the bit field ui settings for the User Interface that the user selected as Boolean.
        /// </summary>
        /// <param name="fieldElement">The field element.</param>
        /// <param name="length">The length.</param>
        /// <param name="controlType">Type of the control.</param>
        /// <param name="toolTip">The tool tip.</param>
        /// <returns>A BitFieldUISettings.</returns>
        private BitFieldUISettings _LoadBooleanUISettings(XElement fieldElement, int length, BitFieldUIControlType controlType, string toolTip)
        {
            BitFieldUISettings uiSettings;

            // Default to StringUISettings, this should only get used if the xml file sets the ui format to Boolean and more than 1 bit is requested by the bitfield
            if (length > 1)
            {
                uiSettings = new StringUISettings(controlType, toolTip);
            }
            else
            {
                bool isActiveHigh = !fieldElement.Element(_ELEMENT_UI_SETTINGS).Element(_ELEMENT_POLARITY).Value.Equals(_ACTIVE_LOW);
                uiSettings = new BooleanUISettings(controlType, toolTip, isActiveHigh);
            }

            return uiSettings;
        }

        /// <summary>
        /// Loads the type of the bit field ui settings for the User Interface that the user selected as Enum.
        /// </summary>
        /// <param name="fieldElement">The field element.</param>
        /// <param name="length">The length.</param>
        /// <param name="controlType">Type of the control.</param>
        /// <param name="toolTip">The tool tip.</param>
        /// <returns>A BitFieldUISettings.</returns>
        private BitFieldUISettings _LoadEnumUISettings(XElement fieldElement, int length, BitFieldUIControlType controlType, string toolTip)
        {
            List<EnumUISettingsItem> enumItems = new List<EnumUISettingsItem>();

            // The "enum" child is required. No "literal" children gives an empty item list.
            foreach (XElement item in fieldElement.Element(_ELEMENT_ENUM).Elements(_ELEMENT_ITEM))
            {
                ulong itemValue;
                string text = item.Value;
                string value = (string)item.Attribute(_ATTRIBUTE_ITEM_VALUE);
                value = value.ToUpper();

                // The "0x" prefix is matched case-insensitively because the value is upper-cased
                // first. Hex values go without the prefix, e.g. "0x1A" is 26, and everything else
                // is binary, e.g. "101" is 5. A missing "value" attribute throws.
                if (value.StartsWith("0X"))
                {
                    itemValue = Convert.ToUInt64(value.Replace("0X", string.Empty), 16);
                }
                else
                {
                    itemValue = Convert.ToUInt64(value, 2);
                }

                enumItems.Add(new EnumUISettingsItem(itemValue, text));
            }

            return new EnumUISettings(controlType, toolTip, enumItems);
        }

        /// <summary>
        /// Loads the type of the bit field ui settings for the User Interface that the user selected as Range.
        /// </summary>
        /// <param name="fieldElement">The field element.</param>
        /// <param name="length">The length.</param>
        /// <param name="controlType">Type of the control.</param>
        /// <param name="toolTip">The tool tip.</param>
        /// <returns>A BitFieldUISettings.</returns>
        private BitFieldUISettings _LoadRangeUISettings(XElement fieldElement, int length, BitFieldUIControlType controlType, string toolTip)
        {
            bool isSigned;
            string units;
            double scale = 1;
            double offset = 0;
            long minimum;
            long maximum;
            long increment = 1;

            XElement uiElement = fieldElement.Element(_ELEMENT_UI_SETTINGS);
            XElement unitsElement = uiElement.Element(_ELEMENT_UNITS);
            XElement scaleElement = uiElement.Element(_ELEMENT_SCALE);
            XElement offsetElement = uiElement.Element(_ELEMENT_OFFSET);
            XElement maxElement = uiElement.Element(_ELEMENT_MAX_VALUE);
            XElement minElement = uiElement.Element(_ELEMENT_MIN_VALUE);
            XElement incrementElement = uiElement.Element(_ELEMENT_INC_VALUE);

            // Only the exact text "SIGNED" is signed. A missing "dataFormat" attribute throws.
            isSigned = ((string)uiElement.Attribute(_ATTRIBUTE_DATA_FORMAT)).Equals(_SIGNED);

            if (isSigned)
            {
                // The default limits follow the width: signed width 8 gives -128 to 127, and
                // unsigned width 8 gives 0 to 255.
                maximum = (1L << (length - 1)) - 1;
                minimum = -(1L << (length - 1));
            }
            else
            {
                maximum = (1L << length) - 1;
                minimum = 0;
            }

            // The optional elements override the defaults computed above. An absent or empty
            // element keeps the default, and text that does not parse throws.
            units = _ReadElementValue(unitsElement, string.Empty);
            scale = _ReadElementValue(scaleElement, Convert.ToDouble, scale);
            offset = _ReadElementValue(offsetElement, Convert.ToDouble, offset);
            maximum = _ReadElementValue(maxElement, Convert.ToInt64, maximum);
            minimum = _ReadElementValue(minElement, Convert.ToInt64, minimum);
            increment = _ReadElementValue(incrementElement, Convert.ToInt64, increment);

            return new RangeUISettings(controlType, toolTip, isSigned, units, scale, offset, minimum, maximum, increment);
        }

        /// <summary>
        /// Loads the type of the bit field ui settings for the User Interface that the user
        /// selected as String or returns this as the default.
        /// </summary>
        /// <param name="fieldElement">The field element.</param>
        /// <param name="length">The length.</param>
        /// <param name="controlType">Type of the control.</param>
        /// <param name="toolTip">The tool tip.</param>
        /// <returns>A BitFieldUISettings.</returns>
        private BitFieldUISettings _LoadStringUISettings(XElement fieldElement, int length, BitFieldUIControlType controlType, string toolTip)
        {
            return new StringUISettings(controlType, toolTip);
        }

        /// <summary>
        /// Returns the default when the element is null or its text is empty. Conversion exceptions
        /// are passed through.
        /// </summary>
        private static TValue _ReadElementValue<TValue>(XElement element, Func<string, TValue> convert, TValue defaultValue)
        {
            string elementValue = _ReadElementValue(element, string.Empty);
            if (elementValue.Equals(string.Empty))
            {
                return defaultValue;
            }

            return convert.Invoke(elementValue);
        }

        private static string _ReadElementValue(XElement element, string defaultValue)
        {
            if (element == null)
            {
                return defaultValue;
            }

            return element.Value;
        }

        #endregion UI Settings Loaders
        #endregion Private Methods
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
        #region IXmlObjectFactory<BitFieldUISettings> Members

        /// <summary>
        /// "UISettings", its "toolTip" child and "width" are required. A missing one throws
        /// NullReferenceException.
        /// </summary>
        public BitFieldUISettings GenerateObject(XElement objectElement)
        {
            XElement uiSettingsElement = objectElement.Element(_ELEMENT_UI_SETTINGS);
            XElement lengthElement = objectElement.Element(_ELEMENT_LENGTH);
            XElement toolTipElement = uiSettingsElement.Element(_ELEMENT_TOOL_TIP);

            #region Load Common UISettings

            string uiType = (string)uiSettingsElement.Attribute(_ATTRIBUTE_UI_TYPE) ?? string.Empty;
            int length = Convert.ToInt32(lengthElement.Value);
            BitFieldUIControlType controlType = _GetControlType(uiSettingsElement);
            string toolTip = toolTipElement.Value;
            #endregion Load Common UISettings

            #region Load specific UiSettings based on the type

            return _LoadBitFieldUISettings(objectElement, uiType, length, controlType, toolTip);

            #endregion Load specific UiSettings based on the type
        }
        #endregion
    }
}
