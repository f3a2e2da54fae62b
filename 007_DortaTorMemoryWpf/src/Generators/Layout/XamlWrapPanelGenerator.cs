using System.Xml.Linq;
using DortaTor.Memory.Wpf.Generators.Content;
using DortaTor.Memory.Wpf.ViewModels;

namespace DortaTor.Memory.Wpf.Generators.Layout
{
    /// <summary>
    /// This class defines the xaml generator for a wrap panel.
    /// </summary>
    public class XamlWrapPanelGenerator : XamlLayoutGenerator
    {
        #region Public Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="XamlWrapPanelGenerator"/> class.
        /// </summary>
        public XamlWrapPanelGenerator()
            : base("WrapPanel")
        {
        }
        #endregion Public Constructors

        #region Protected Methods

        /// <summary>
        /// Gets the default content generator.
        /// </summary>
        protected override XamlContentGenerator GetDefaultContentGenerator(FunctionalGroupViewModel childViewModel)
        {
            // Inside a wrap panel, each child group is shown as a group box that carries the
            // group's orientation.
            XamlGroupBoxGenerator groupBox = new XamlGroupBoxGenerator();
            groupBox.LayoutGenerator.UpdateOrientation(childViewModel.WrappedGroup.Orientation);
            return groupBox;
        }

        /// <summary>
        /// Performs the layout.
        /// </summary>
        /// <param name="layoutElement">The layout element.</param>
        protected override void PerformLayout(XElement layoutElement)
        {
            // The enum value is written as text, such as "Horizontal", which the parser converts
            // back into the enum.
            XAttribute orientationAttribute = new XAttribute(XName.Get("Orientation"), this.Orientation);
            layoutElement.Add(orientationAttribute);
            // The attribute goes on before the base adds children, so it is written before them.
            base.PerformLayout(layoutElement);
        }
        #endregion Protected Methods
    }
}
