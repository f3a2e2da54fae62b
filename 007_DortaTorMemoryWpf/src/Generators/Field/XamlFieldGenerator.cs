using System.IO;
using System.Xml.Linq;
using DortaTor.Memory.BitFields;
using DortaTor.Memory.Wpf.Resources;
using DortaTor.Memory.Wpf.ViewModels;
using Yoda.Documentation;

namespace DortaTor.Memory.Wpf.Generators.Field
{
    /// <summary>
    /// This class defines the base for a <see cref="BitField"/> xaml generator.
    /// </summary>
    public abstract class XamlFieldGenerator : IXamlElementGenerator
    {
        #region Public Constructors

        /// <summary>
        /// The element name is the root control that GenerateElement creates for this field.
        /// </summary>
        protected XamlFieldGenerator ( string elementName, BitFieldViewModel viewModel)
        {
            ElementName = elementName;
            this.ViewModel = viewModel;
        }

        #endregion Public Constructors

        #region Public Properties

        /// <summary>
        /// Gets the bit field's <see cref="BitFieldViewModel"/>.
        /// </summary>
        public BitFieldViewModel ViewModel { get; private set; }

        #endregion Public Properties

        #region Protected Methods

        /// <summary>
        /// Creates an XML element.
        /// </summary>
        /// <param name="elementName"></param>
        /// <returns>
        /// Returns the xml element
        /// </returns>
        protected XElement CreateControlElement(string elementName)
        {
            XNamespace defaultNamespace = Resources.Namespaces.DefaultNamespace;
            XName name = defaultNamespace + elementName;
            return new XElement(name);
        }

        /// <summary>
        /// A null view model is tolerated here only; the other steps of GenerateElement dereference
        /// it.
        /// </summary>
        protected virtual void AddToolTipAttributes(XElement fieldElement)
        {
            if(ViewModel != null)
            {
                // A null ToolTip throws here. Whitespace-only text is treated as no tooltip.
                if (ViewModel.UISettings.ToolTip.Trim() != string.Empty)
                {
                    // 25000 ms keeps long tooltips open for 25 seconds.
                    XAttribute showDurationAttribute
                        = new XAttribute(XName.Get("ToolTipService.ShowDuration"), "25000");

                    fieldElement.Add(showDurationAttribute);

                    // The tooltip content is built in a separate tree, so the styles are merged in
                    // locally for its elements to resolve.
                    this._AddResourcesElement(fieldElement);
                }
            }
        }

        /// <summary>
        /// Adds the style attribute.
        /// </summary>
        /// <param name="fieldElement">The field element.</param>
        protected virtual void AddStyleAttribute(XElement fieldElement)
        {
        }

        /// <summary>
        /// Adds the data context attribute.
        /// </summary>
        /// <param name="fieldElement">The field element.</param>
        protected virtual void AddDataContextAttribute(XElement fieldElement)
        {
            // Doubled braces emit literal ones; a field named CLK gives {Binding
            // Path=Fields[CLK]}, which indexes the parent group view model's Fields dictionary.
            string format = "{{Binding Path=Fields[{0}]}}";
            XAttribute dataContextAttribute
                = new XAttribute(XName.Get("DataContext"), string.Format(format, this.ViewModel.Name));

            fieldElement.Add(dataContextAttribute);
        }

        protected void AddElementContent(XElement fieldElement)
        {
            XNamespace defaultNamespace = Resources.Namespaces.DefaultNamespace;

            // This runs before the attributes are added, so the ToolTip property element is the
            // first child of the field element.
            if (ViewModel.UISettings.ToolTip.Trim() != string.Empty)
            {
                // Create an expression, expand it, and get the root element
                var expression = new YodaDocExpression(ViewModel.UISettings.ToolTip);
                // If Evaluate returns anything other than an XElement, root is null and the
                // TextBlock stays empty.
                var root = expression.Evaluate() as XElement;

                // Make a parent TextBlock element
                var contentRoot = new XElement(defaultNamespace + "TextBlock");

                // Add the root {Yoda Expression} elmeent
                contentRoot.Add(root);

                // Give all children elements the namespace of the rest of the UI.
                foreach (XElement elem in contentRoot.Elements())
                    _addNameSpace(elem, defaultNamespace);

                // Wrap the parsed content in the field's ToolTip property element.
                XElement toolTipElement = new XElement(XName.Get(fieldElement.Name + ".ToolTip"));

                // The property element name keeps the field element's own namespace, making
                // StackPanel.ToolTip resolve in the presentation namespace.
                toolTipElement.Add(contentRoot);
                fieldElement.Add(toolTipElement);
            }
        }

        /// <summary>
        /// Recursion follows the element depth, so a deeply nested tooltip expression goes as deep
        /// on the stack.
        /// </summary>
        private void _addNameSpace(XElement el, XNamespace ns)
        {
            // The documentation library supplies elements with no namespace,
            // so each element's name is rebuilt with the given namespace.
            el.Name = ns + el.Name.LocalName;

            // Text and attributes are kept; only element names are changed.
            if (!el.HasElements) return;

            foreach (var child in el.Elements())
                _addNameSpace(child, ns);
        }


        /// <summary>
        /// Processes the field element.
        /// </summary>
        /// <param name="fieldElement">The field element.</param>
        protected virtual void ProcessFieldElement(XElement fieldElement)
        {
        }

        private void _AddResourcesElement(XElement fieldElement)
        {
            XNamespace defaultNamespace = Resources.Namespaces.DefaultNamespace;
            XElement resourcesElement 
                = new XElement(defaultNamespace + string.Format("{0}.Resources", fieldElement.Name.LocalName));
            XElement resourceDictionary = new XElement(defaultNamespace + "ResourceDictionary");
            XAttribute sourceAttribute 
                = new XAttribute(XName.Get("Source"), MemoryMapResourceProvider.Resources.Source.AbsoluteUri);

            resourceDictionary.Add(sourceAttribute);
            resourcesElement.Add(resourceDictionary);
            fieldElement.Add(resourcesElement);
        }

        #endregion Protected Methods

        #region Public Methods

        /// <summary>
        /// Creates the XamlFieldGenerator based on the specified bit field.
        /// </summary>
        /// <param name="viewModel">The field for which to build the xaml field generator.</param>
        /// <returns>
        /// Returns a XamlFieldGenerator derived class capable of properly displaying the specified
        /// bit field based on UI settings.
        /// </returns>
        public static XamlFieldGenerator CreateFieldGenerator(BitFieldViewModel viewModel)
        {
            BitFieldUISettings settings = viewModel.UISettings;
            // Only boolean settings can pick between button and checkbox; the other Button control
            // types are ignored.
            if (settings is BooleanUISettings)
            {
                if (settings.ControlType == BitFieldUIControlType.Button)
                {
                    return new XamlButtonGenerator(viewModel);
                }
                else
                {
                    return new XamlCheckBoxGenerator(viewModel);
                }
            }
            else if(settings is EnumUISettings)
            {
                return new XamlComboBoxGenerator(viewModel);
            }
            else if(settings is RangeUISettings)
            {
                // Range settings and any unknown settings type both fall through to a text box.
                return new XamlTextBoxGenerator(viewModel);
            }

            return new XamlTextBoxGenerator(viewModel);
        }

        #endregion Public Methods

        public string ElementName { get; private set; }

        /// <summary>
        /// The order matters: content first so the ToolTip property element comes before the
        /// children added by ProcessFieldElement, then attributes, style and data context.
        /// </summary>
        public XElement GenerateElement()
        {
            XElement fieldElement = this.CreateControlElement(ElementName);

            this.AddElementContent(fieldElement);
            this.AddToolTipAttributes(fieldElement);
            this.AddStyleAttribute(fieldElement);
            this.AddDataContextAttribute(fieldElement);
            // The combo box and text box generators add their label and control here, as the last
            // children.
            this.ProcessFieldElement(fieldElement);

            return fieldElement;
        }
    }
}
