using System;
using DortaTor.Memory.Wpf.Resources;
using DortaTor.Memory.Wpf.ViewModels;
using System.Xml.Linq;

namespace DortaTor.Memory.Wpf.Generators.Field
{
    /// <summary>
    /// This class defines the <see cref="XamlFieldGenerator"/> for a <see cref="TextBox"/>.
    /// </summary>
    public class XamlTextBoxGenerator : XamlFieldGenerator
    {
        #region Public Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="XamlTextBoxGenerator"/> class.
        /// </summary>
        /// <param name="viewModel">The bit field's <see cref="BitFieldViewModel"/></param>
        public XamlTextBoxGenerator(BitFieldViewModel viewModel)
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
            // The field element is a StackPanel with a label and a text box; tooltip, resources
            // and data context sit on the panel, and the children inherit the context.
            XElement textBlockElement = this.CreateControlElement("TextBlock");
            XElement textBoxElement = this.CreateControlElement("TextBox");

            MemoryMapResourceProvider.AddStyleAttribute(textBlockElement, "BitFieldTextLabelStyle");
            this._AddTextBoxStyleAttribute(textBoxElement);

            fieldElement.Add(textBlockElement, textBoxElement);
        }
        #endregion Protected Methods

        #region Private Methods
        /// <summary>
        /// Adds the text box style attribute.
        /// </summary>
        /// <param name="textBoxElement">The text box element.</param>
        private void _AddTextBoxStyleAttribute(XElement textBoxElement)
        {
            // Read-only fields get their own text box style; every other access type uses the
            // editable style.
            if (this.ViewModel.Implementation.AccessType == BitFieldAccessType.ReadOnly)
            {
                MemoryMapResourceProvider.AddStyleAttribute(textBoxElement, "BitFieldReadOnlyTextBoxStyle");
            }
            else
            {
                MemoryMapResourceProvider.AddStyleAttribute(textBoxElement, "BitFieldTextBoxStyle");
            }
        }
        #endregion Private Methods
    }
}
