/*
 * Builds pin group definitions from an XML element. Element names are resolved in the target
 * namespace of a schema embedded in the assembly beside this type. The namespace is read once in
 * the static constructor, and each instance then turns the element's PinGroup children into
 * PinGroup objects.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using System.Xml.Schema;
using DortaTor.Common.Xml;

namespace DortaTor.Hardware.Ports
{
    public class XPinGroupLoader
    {
        private static XNamespace _namespace;

        private List<PinGroup> _pinGroups;

        static XPinGroupLoader()
        {
            Type type = typeof(XPinGroupLoader);
            Assembly assembly = Assembly.GetAssembly(type);
            // Any schema validation event is rethrown, so an error in the embedded schema makes
            // the type fail on its first use.
            XmlSchema schema = XmlSchema.Read(
                assembly.GetManifestResourceStream(type, "XPinGroupLoader.xsd"),
                delegate(object o, ValidationEventArgs e) { throw e.Exception; });
            _namespace = schema.TargetNamespace;
        }

        public XPinGroupLoader(XElement element)
        {
            XElement pinGroupsElement = element.Element(_namespace + "PinGroups");
            if (pinGroupsElement != null)
            {
                // Name and Description default to empty, which makes each group's name fall back
                // to its ID. Length defaults to 1 when the attribute is absent.
                _pinGroups = new List<PinGroup>(
                    from e in pinGroupsElement.Elements(_namespace + "PinGroup")
                    select new PinGroup(
                        XAttributeReader.ReadString(e, "ID"),
                        XAttributeReader.ReadString(e, "Name", ""),
                        XAttributeReader.ReadString(e, "Description", ""),
                        XAttributeReader.ReadAttribute<int>(e, "Length", Convert.ToInt32, 1)));
            }
            else
            {
                // When there is no PinGroups element, the loader yields an empty list rather than
                // null.
                _pinGroups = new List<PinGroup>();
            }
        }

        public IEnumerable<PinGroup> PinGroups
        {
            get
            {
                return _pinGroups;
            }
        }
    }
}
