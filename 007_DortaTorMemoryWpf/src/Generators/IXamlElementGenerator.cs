using System.Xml.Linq;

namespace DortaTor.Memory.Wpf.Generators
{
    /// <summary>
    /// The "base" interface for all XAML element generators.
    /// </summary>
    public interface IXamlElementGenerator
    {
        /// <summary>
        /// Gets the name of the element this implementation is able to generate.
        /// </summary>
        string ElementName { get; }

        /// <summary>
        /// Generates the <see cref="ElementName"/> element as an <see cref="XElement"/>.
        /// </summary>
        /// <returns>The generated <see cref="XElement"/>.</returns>
        XElement GenerateElement();
    }
}
