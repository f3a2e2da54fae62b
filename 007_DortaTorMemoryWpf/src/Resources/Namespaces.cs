using System.Xml.Linq;

namespace DortaTor.Memory.Wpf.Resources
{
    /// <summary>
    /// Provides a static interface to the XML namespaces
    /// needed by the layout logic, namely the default
    /// and xaml namespaces.
    /// </summary>
    internal static class Namespaces
    {
        /// <summary>
        /// Gets the default namespace.
        /// </summary>
        public static XNamespace DefaultNamespace { get; private set; }

        /// <summary>
        /// Gets the XAML namespace.
        /// </summary>
        public static XNamespace XamlNamespace { get; private set; }

        /// <summary>
        /// These URIs are the standard WPF presentation and XAML namespaces; generated elements
        /// must use the first, or the markup parser will not find the controls.
        /// </summary>
        static Namespaces ()
        {
            Namespaces.DefaultNamespace = XNamespace.Get("http://schemas.microsoft.com/winfx/2006/xaml/presentation");
            Namespaces.XamlNamespace = XNamespace.Get("http://schemas.microsoft.com/winfx/2006/xaml");
        }
    }
}
