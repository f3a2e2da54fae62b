using System;
using System.Xml.Linq;

namespace DortaTor.Common.Xml
{
    /// <summary>
    /// Creates objects whose type an XML element names.
    /// </summary>
    public static class XActivator
    {
        /// <summary>
        /// Creates an instance of the type named by the Type attribute of the element
        /// (an assembly-qualified name), passing the arguments to its constructor.
        /// </summary>
        public static T CreateInstance<T>(XElement typeElement, params object[] ctorArgs)
        {
            Type type = Type.GetType(XAttributeReader.ReadString(typeElement, "Type"), true);
            return (T)Activator.CreateInstance(type, ctorArgs);
        }
    }
}
