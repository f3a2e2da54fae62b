using System.Xml.Linq;
using DortaTor.Memory.Wpf.Generators.Layout;
using DortaTor.Memory.Wpf.ViewModels;

namespace DortaTor.Memory.Wpf.Generators.Content
{
    /// <summary>
    /// An <see cref="IXamlElementGenerator"/> implementation responsible for generating <see cref="GroupBox"/>
    /// elements.
    /// </summary>
    public class XamlGroupBoxGenerator : XamlContentGenerator
    {
        #region Constructors

        /// <summary>
        /// Initializes a new <see cref="XamlGroupBoxGenerator"/>.
        /// </summary>
        public XamlGroupBoxGenerator()
            : base("GroupBox")
        {
            // This wrap panel is only a starting value. Assigning ViewModel replaces it with a
            // generator chosen from the group's isTabbed flag.
            LayoutGenerator = new XamlWrapPanelGenerator();
        }

        /// <summary>
        /// Initializes a new <see cref="XamlGroupBoxGenerator"/>.
        /// </summary>
        /// <param name="viewModel">The <see cref="FunctionalGroupViewModel"/> that defines the <see cref="GroupBox"/>.</param>
        public XamlGroupBoxGenerator(FunctionalGroupViewModel viewModel)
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
            // element.
            Resources.MemoryMapResourceProvider.AddStyleAttribute(contentControlElement, "FunctionalGroupGroupBoxStyle");
        }

        #endregion
    }
}
