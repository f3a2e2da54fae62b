using System;
using System.Xml.Linq;

using DortaTor.Memory.Wpf.Generators.Layout;
using DortaTor.Memory.Wpf.ViewModels;

namespace DortaTor.Memory.Wpf.Generators.Content
{
    /// <summary>
    /// The base implementation of <see cref="IXamlElementGenerator"/> used to generate content elements.
    /// </summary>
    public abstract class XamlContentGenerator : IXamlElementGenerator
    {
        private FunctionalGroupViewModel _viewModel;
        private XamlLayoutGenerator _layoutGenerator;

        #region Constructors

        /// <summary>
        /// Initializes a new <see cref="XamlContentGenerator"/>.
        /// </summary>
        /// <param name="elementName">The name of the content element to generate.</param>
        protected XamlContentGenerator(string elementName)
        {
            ElementName = elementName;
            _viewModel = null;
            _layoutGenerator = null;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets the <see cref="FunctionalGroupViewModel"/> that defines the content element.
        /// </summary>
        public FunctionalGroupViewModel ViewModel
        {
            get { return _viewModel; }
            set
            {
                _viewModel = value;

                // The setter always replaces the layout generator. A tabbed group gets a tab
                // control and any other group gets a wrap panel, so a LayoutGenerator assigned
                // earlier is discarded. The value must not be null, because WrappedGroup is read
                // at once.
                if (_viewModel.WrappedGroup.isTabbed)
                {
                    _layoutGenerator = new XamlTabControlGenerator();
                }
                else
                {
                    _layoutGenerator = new XamlWrapPanelGenerator();
                }
                // The orientation is set before the layout generator receives the view model in
                // _InitializeLayoutGenerator.
                _layoutGenerator.UpdateOrientation(ViewModel.WrappedGroup.Orientation);
                _InitializeLayoutGenerator();
            }
        }

        /// <summary>
        /// Gets or sets the <see cref="XamlLayoutGenerator"/> responsible for translating this generator's <see cref="ViewModel"/>'s
        /// layout data into XML elements.
        /// </summary>
        public XamlLayoutGenerator LayoutGenerator
        {
            get { return _layoutGenerator; }
            set
            {
                _layoutGenerator = value;
                _InitializeLayoutGenerator();
            }
        }

        /// <summary>
        /// Gets a value indicating whether this generator has enough information to generate its element.
        /// </summary>
        protected bool CanGenerateElement
        {
            get { return (ViewModel != null) && (LayoutGenerator != null); }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Initializes the layout generator to ensure it has the correct <see cref="FunctionalGroupViewModel"/>
        /// to work with.
        /// </summary>
        private void _InitializeLayoutGenerator()
        {
            // Either property may be assigned first. The view model is copied across whenever one
            // of them changes, which keeps the two paired.
            if (LayoutGenerator != null)
            {
                LayoutGenerator.ViewModel = ViewModel;
            }
        }

        #endregion

        #region Protected Methods

        /// <summary>
        /// Overridable method used to perform any required writes to the <see cref="XElement"/> that
        /// defines the <see cref="FunctionalGroupViewModel"/> to the new content element.
        /// </summary>
        /// <param name="contentElement">The <see cref="XElement"/> to write.</param>
        protected virtual void AddStyleAttribute(XElement contentElement)
        {
        }

        /// <summary>
        /// Overridable method used to perform any required writes to the <see cref="XElement"/> that
        /// defines the <see cref="FunctionalGroupViewModel"/> to the new content element.
        /// </summary>
        /// <param name="contentElement">The <see cref="XElement"/> to write.</param>
        protected virtual void AddDataContextAttribute(XElement contentElement)
        {
            // Braces are doubled to escape string.Format. A group named "ctrl" yields "{Binding
            // Path=Groups[ctrl]}".
            XAttribute dataContext = new XAttribute("DataContext", string.Format("{{Binding Path=Groups[{0}]}}", ViewModel.Name));
            contentElement.Add(dataContext);
        }

        /// <summary>
        /// Overridable method used to perform any required writes to the <see cref="XElement"/> that
        /// defines the <see cref="FunctionalGroupViewModel"/> to the new content element.
        /// </summary>
        /// <param name="contentElement">The <see cref="XElement"/> to write.</param>
        protected virtual void ProcessContentElement(XElement contentElement)
        {
            if (ViewModel != null)
            {
                // A value of -1 means no limit and no attribute is written. Any other value,
                // including 0, is written as it is.
                if (ViewModel.WrappedGroup.MaxWidth != -1)
                {
                    XAttribute maxWidth = new XAttribute("MaxWidth", ViewModel.WrappedGroup.MaxWidth);
                    contentElement.Add(maxWidth);
                }

                if (ViewModel.WrappedGroup.MaxHeight != -1)
                {
                    XAttribute maxHeight = new XAttribute("MaxHeight", ViewModel.WrappedGroup.MaxHeight);
                    contentElement.Add(maxHeight);
                }

                // The resources element is added after the size attributes and before the layout
                // child.
                _AddResourcesElement(contentElement);
            }
        }

        /// <summary>
        /// Adds the content element's resource section.
        /// </summary>
        /// <param name="contentElement">The content element to add.</param>
        private void _AddResourcesElement(XElement contentElement)
        {
            XNamespace ns = Resources.Namespaces.DefaultNamespace;
            // The property-element name follows the content element's own name, for example
            // "GroupBox.Resources".
            XElement resources = new XElement(ns + string.Format("{0}.Resources", contentElement.Name.LocalName));

            XElement resourceDictionary = new XElement(ns + "ResourceDictionary");
            // Every generated element points at the same shared dictionary, so style keys used by
            // subclasses must exist there.
            XAttribute resourceSource = new XAttribute("Source", Resources.MemoryMapResourceProvider.Resources.Source.AbsoluteUri);
            resourceDictionary.Add(resourceSource);

            resources.Add(resourceDictionary);
            contentElement.Add(resources);
        }

        #endregion

        #region IXamlElementGenerator Members

        /// <inheritdoc />
        public string ElementName
        {
            get;
            private set;
        }

        /// <inheritdoc />
        public XElement GenerateElement()
        {
            // Both ViewModel and LayoutGenerator must be set. Otherwise the call throws instead of
            // emitting a partial element.
            if (CanGenerateElement)
            {
                XElement result = new XElement(Resources.Namespaces.DefaultNamespace + ElementName);

                // The order is style, data context, then size limits and resources. The layout
                // element is added last, so it ends up as the final child.
                AddStyleAttribute(result);
                AddDataContextAttribute(result);
                ProcessContentElement(result);

                XElement layoutElement = LayoutGenerator.GenerateElement();
                result.Add(layoutElement);

                return result;
            }
            else
            {
                throw new InvalidOperationException("The content generator cannot generate the element in its current state.");
            }
        }

        #endregion

    }
}
