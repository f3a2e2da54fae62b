using System;
using DortaTor.Memory.Wpf.Resources;
using DortaTor.Memory.Wpf.ViewModels;
using System.Xml.Linq;

namespace DortaTor.Memory.Wpf.Generators.Field
{
    /// <summary>
    /// This class defines the <see cref="XamlFieldGenerator"/> for a <see cref="ComboBox"/>.
    /// </summary>
    public class XamlComboBoxGenerator : XamlFieldGenerator
    {
        #region Public Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="XamlComboBoxGenerator"/> class.
        /// </summary>
        /// <param name="viewModel">The bit field's <see cref="BitFieldViewModel"/></param>
        public XamlComboBoxGenerator(BitFieldViewModel viewModel)
            : base("StackPanel", viewModel)
        {
        }
        #endregion Public Constructors

        #region Protected Methods
        /// <summary>
        /// Processes the field element.
        /// </summary>
        /// <param name="fieldElement">The field element.</param>
        protected override void ProcessFieldElement(XElement fieldElement)
        {
            // The field element is a StackPanel holding a label and the combo box; the panel gets
            // the tooltip and the data context.
            XElement textBlockElement = this.CreateControlElement("TextBlock");
            XElement comboBoxElement = this.CreateControlElement("ComboBox");

            // Same label style as the text box generator, so labels look the same across field
            // types.
            MemoryMapResourceProvider.AddStyleAttribute(textBlockElement, "BitFieldTextLabelStyle");
            this._AddComboBoxStyleAttribute(comboBoxElement);

            fieldElement.Add(textBlockElement, comboBoxElement);
        }
        #endregion Protected Methods

        #region Private Methods
        /// <summary>
        /// Adds the combo box style attribute.
        /// </summary>
        /// <param name="comboBoxElement">The combo box element.</param>
        private void _AddComboBoxStyleAttribute(XElement comboBoxElement)
        {
            // Read-only fields get their own combo box style; every other access type uses the
            // editable style.
            if (this.ViewModel.Implementation.AccessType == BitFieldAccessType.ReadOnly)
            {
                MemoryMapResourceProvider.AddStyleAttribute(comboBoxElement, "BitFieldReadOnlyComboBoxStyle");
            }
            else
            {
                MemoryMapResourceProvider.AddStyleAttribute(comboBoxElement, "BitFieldComboBoxStyle");
            }
        }
        #endregion Private Methods
    }
}
