using System;
using System.Xml.Linq;

namespace DortaTor.Common.Xml
{
    /// <summary>
    /// Reads attributes of XML elements.
    /// </summary>
    public static class XAttributeReader
    {
        /// <summary>Reads a required attribute; throws when it is missing.</summary>
        public static string ReadString(this XElement element, string name)
        {
            XAttribute attribute = element.Attribute(name);
            if (attribute == null)
                throw new FormatException("Missing attribute " + name + " on " + element.Name + ".");
            return attribute.Value;
        }
        /// <summary>Reads an attribute, or returns the default value when it is missing.</summary>
        public static string ReadString(this XElement element, string name, string defaultValue)
        {
            XAttribute attribute = element.Attribute(name);
            return attribute == null ? defaultValue : attribute.Value;
        }
        /// <summary>Reads a required attribute and converts it.</summary>
        public static T ReadAttribute<T>(this XElement element, string name, Func<string, T> convert)
        {
            return convert(ReadString(element, name));
        }
        /// <summary>Reads an attribute and converts it, or returns the default value when it is missing.</summary>
        public static T ReadAttribute<T>(this XElement element, string name, Func<string, T> convert, T defaultValue)
        {
            XAttribute attribute = element.Attribute(name);
            return attribute == null ? defaultValue : convert(attribute.Value);
        }
    }
}
