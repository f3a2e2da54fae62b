using System.Windows.Controls;
using System.Xml.Linq;
using DortaTor.Memory.Wpf.Resources;
using DortaTor.Memory.Wpf.Generators.Layout;
using DortaTor.Memory.Wpf.ViewModels;

namespace DortaTor.Memory.Wpf.Generators.Content
{
    /// <summary>
    /// An <see cref="IXamlElementGenerator"/> implementation responsible for generating <see cref="TabItem"/>
    /// elements.
    /// </summary>
    public class XamlTabItemGenerator : XamlContentGenerator
    {
        #region Constructors

        /// <summary>
        /// Initializes a new <see cref="XamlTabItemGenerator"/>.
        /// </summary>
        public XamlTabItemGenerator()
            : base("TabItem")
        {
            // This wrap panel is only a starting value. Assigning ViewModel replaces it with a
            // generator chosen from the group's isTabbed flag.
            LayoutGenerator = new XamlWrapPanelGenerator();
        }

        /// <summary>
        /// Initializes a new <see cref="XamlTabItemGenerator"/>.
        /// </summary>
        /// <param name="viewModel">The <see cref="FunctionalGroupViewModel"/> that defines the <see cref="TabItem"/>.</param>
        public XamlTabItemGenerator(FunctionalGroupViewModel viewModel)
            : this()
        {
            ViewModel = viewModel;
        }

        #endregion

        #region Protected Methods

        /// <inheritdoc />
        protected override void AddStyleAttribute(XElement contentControlElement)
        {
            // The style key is resolved in the resource dictionary that the base class adds to the
            // element. It must be present there for the tab item to be styled.
            Resources.MemoryMapResourceProvider.AddStyleAttribute(contentControlElement, "FunctionalGroupTabItemStyle");
        }

        #endregion
    }
}
