using DortaTor.Memory.Wpf.Resources;
using DortaTor.Memory.Wpf.ViewModels;
using System.Xml.Linq;

namespace DortaTor.Memory.Wpf.Generators.Field
{
    /// <summary>
    /// This class defines the <see cref="XamlFieldGenerator"/> for a <see cref="Button"/>.
    /// </summary>
    public class XamlButtonGenerator : XamlFieldGenerator
    {
        #region Public Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="XamlButtonGenerator"/> class.
        /// </summary>
        /// <param name="viewModel">The bit field's <see cref="BitFieldViewModel"/></param>
        public XamlButtonGenerator(BitFieldViewModel viewModel)
            : base("Button", viewModel)
        {
        }
        #endregion Public Constructors

        #region Protected Methods

        /// <summary>
        /// Adds the style attribute.
        /// </summary>
        /// <param name="fieldElement">The field element.</param>
        protected override void AddStyleAttribute(XElement fieldElement)
        {
            // Only applied if Styles.xaml has this key; otherwise the button has no style.
            MemoryMapResourceProvider.AddStyleAttribute(fieldElement, "ToggleBooleanBitFieldButtonStyle");
        }
        #endregion Protected Methods
    }
}
