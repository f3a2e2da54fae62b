using System;
using DortaTor.Memory.Wpf.Resources;
using DortaTor.Memory.Wpf.ViewModels;
using System.Xml.Linq;

namespace DortaTor.Memory.Wpf.Generators.Field
{
    /// <summary>
    /// This class defines the <see cref="XamlFieldGenerator"/> for a <see cref="CheckBox"/>.
    /// </summary>
    public class XamlCheckBoxGenerator : XamlFieldGenerator
    {
        #region Public Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="XamlCheckBoxGenerator"/> class.
        /// </summary>
        /// <param name="viewModel">The bit field's <see cref="BitFieldViewModel"/></param>
        public XamlCheckBoxGenerator(BitFieldViewModel viewModel)
            : base("CheckBox", viewModel)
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
            // Read-only fields get a separate style; every other access type gets the editable
            // one.
            if (this.ViewModel.Implementation.AccessType == BitFieldAccessType.ReadOnly)
            {
                MemoryMapResourceProvider.AddStyleAttribute(fieldElement, "BitFieldReadOnlyCheckBoxStyle");
            }
            else
            {
                MemoryMapResourceProvider.AddStyleAttribute(fieldElement, "BitFieldCheckBoxStyle");
            }
        }
        #endregion Protected Methods
    }
}
