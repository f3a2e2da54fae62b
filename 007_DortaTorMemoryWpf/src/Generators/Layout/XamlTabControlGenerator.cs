using DortaTor.Memory.Wpf.Generators.Content;
using DortaTor.Memory.Wpf.ViewModels;

namespace DortaTor.Memory.Wpf.Generators.Layout
{
    /// <summary>
    /// This class defines the xaml generator for a tab control.
    /// </summary>
    public class XamlTabControlGenerator : XamlLayoutGenerator
    {
        #region Public Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="XamlTabControlGenerator"/> class.
        /// </summary>
        public XamlTabControlGenerator()
            : base("TabControl")
        {
        }
        #endregion Public Constructors

        #region Protected Methods

        /// <summary>
        /// Gets the default content generator.
        /// </summary>
        protected override XamlContentGenerator GetDefaultContentGenerator(FunctionalGroupViewModel childViewModel)
        {
            // Each child group becomes a tab whose inner layout follows the group's own
            // orientation text.
            XamlTabItemGenerator tabItem = new XamlTabItemGenerator();
            tabItem.LayoutGenerator.UpdateOrientation(childViewModel.WrappedGroup.Orientation);
            return tabItem;
        }

        #endregion Protected Methods
    }
}
