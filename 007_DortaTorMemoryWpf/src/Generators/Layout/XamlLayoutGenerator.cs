using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Controls;
using System.Xml.Linq;
using DortaTor.Memory.Wpf.Generators.Content;
using DortaTor.Memory.Wpf.Generators.Field;
using DortaTor.Memory.Wpf.Resources;
using DortaTor.Memory.Wpf.ViewModels;

namespace DortaTor.Memory.Wpf.Generators.Layout
{
    /// <summary>
    /// This class defines the MemoryMap abstract layout base class.
    /// </summary>
    public abstract class XamlLayoutGenerator : IXamlElementGenerator
    {
        #region Private Fields
        /// <summary>
        /// Setting the view model through the property rebuilds both generator lists.
        /// </summary>
        private FunctionalGroupViewModel _viewModel;
        #endregion Private Fields

        #region Protected Abstract Methods

        /// <summary>
        /// Gets the default content generator.
        /// </summary>
        /// <returns></returns>
        protected abstract XamlContentGenerator GetDefaultContentGenerator(FunctionalGroupViewModel childViewModel);

        #endregion Protected Abstract Methods

        #region Public Constructors
        /// <summary>
        /// Initializes a new instance of the <see cref="XamlLayoutGenerator"/> class.
        /// </summary>
        /// <param name="elementName">The associated xaml element name.</param>
        protected XamlLayoutGenerator(string elementName)
        {
            ElementName = elementName;
            // Going through the property setter leaves both generator lists empty instead of null.
            ViewModel = null;
            Orientation = Orientation.Vertical;
        }
        #endregion Public Constructors
        #region Public Properties

        /// <summary>
        /// Gets or sets the view model the layout generator is associated with.
        /// </summary>
        /// <value>
        /// The view model the layout generator is associated with.
        /// </value>
        public FunctionalGroupViewModel ViewModel
        {
            get { return _viewModel; }
            set
            {
                _viewModel = value;
                // The generator lists are snapshots; groups or fields added later are not picked
                // up until ViewModel is set again.
                this._InitializeGenerators();
            }
        }

        /// <summary>
        /// Gets the collection of content generators.
        /// </summary>
        public IEnumerable<XamlContentGenerator> ContentGenerators { get; private set; }

        /// <summary>
        /// Gets the collection of field generators.
        /// </summary>
        public IEnumerable<XamlFieldGenerator> FieldGenerators { get; private set; }

        /// <summary>
        /// Gets a value indicating whether this instance has valid view model.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance has valid view model; otherwise, <c>false</c>.
        /// </value>
        protected bool HasValidViewModel { get { return this.ViewModel != null; } }

        /// <summary>
        /// Gets or sets the orientation.
        /// </summary>
        public Orientation Orientation { get; set; }

        /// <summary>
        /// Gets the associated xaml element name.
        /// </summary>
        public string ElementName { get; private set; }
        #endregion Public Properties

        #region Public Methods
        /// <summary>
        /// Updates the orientation.
        /// </summary>
        /// <param name="value">New value</param>
        [SuppressMessage("Microsoft.Globalization", "CA1308:NormalizeStringsToUppercase", Justification = "Lower case strings are intentional")]
        public void UpdateOrientation(string value)
        {
            // "horizontal" in any casing gives Horizontal; any other text, and null, gives Vertical.
            Orientation = (value?.ToLowerInvariant() == "horizontal") 
                ? Orientation.Horizontal 
                : Orientation.Vertical;
        }

        /// <summary>
        /// Generates the layout element.
        /// </summary>
        /// <returns>The generated layout element.</returns>
        public XElement GenerateElement()
        {
            // The element name takes the presentation namespace so the parser resolves it to a WPF
            // control.
            XElement layoutElement = new XElement(Namespaces.DefaultNamespace + ElementName);
            this.PerformLayout(layoutElement);
            return layoutElement;
        }
        #endregion Public Methods
        #region Private Methods
        /// <summary>
        /// Initializes the content and field generators based on the <see cref="XamlLayoutGenerator"/>s.
        /// <see cref="FunctionalGroupViewModel"/> and <see cref="ViewModel"/>.
        /// </summary>
        void _InitializeGenerators()
        {
            if (this.HasValidViewModel)
            {
                this.ContentGenerators = this._GetContentGenerators(_viewModel);
                this.FieldGenerators = this._GetFieldGenerators(_viewModel);
            }
            else
            {
                // Empty arrays allow GenerateElement to run without a view model and yield a bare
                // element.
                this.ContentGenerators = new XamlContentGenerator[0];
                this.FieldGenerators = new XamlFieldGenerator[0];
            }
        }

        /// <summary>
        /// Gets a collection of content generators for the child
        /// <see cref="FunctionalGroupViewModel"/>'s of the specified
        /// <see cref="FunctionalGroupViewModel"/>.
        /// </summary>
        /// <param name="viewModel">The parent view model for which to create the content generators.</param>
        private IEnumerable<XamlContentGenerator> _GetContentGenerators(FunctionalGroupViewModel viewModel)
        {
            // Reading Groups here triggers the lazy build of the child view models.
            var contentGenerators = new XamlContentGenerator[viewModel.Groups.Count];
            IEnumerator<FunctionalGroupViewModel> childGroups = viewModel.Groups.Values.GetEnumerator();
            for (int i = 0; i < contentGenerators.Length; i++)
            {
                // The enumerator and array are walked in step, so the dictionary must not change
                // while this runs; it follows the dictionary's enumeration order, which is not
                // guaranteed to be insertion order.
                childGroups.MoveNext();
                contentGenerators[i] = this.GetDefaultContentGenerator(childGroups.Current);
                // The subclass gets the child to read its settings, but the child view model is
                // assigned only after creation.
                contentGenerators[i].ViewModel = childGroups.Current;
            }

            return contentGenerators;
        }

        private IEnumerable<XamlFieldGenerator> _GetFieldGenerators(FunctionalGroupViewModel viewModel)
        {
            var fieldGenerators = new XamlFieldGenerator[viewModel.Fields.Count];
            IEnumerator<BitFieldViewModel> fields = viewModel.Fields.Values.GetEnumerator();
            for (int i = 0; i < fieldGenerators.Length; i++)
            {
                fields.MoveNext();
                // The factory picks the control type from the field's UI settings.
                fieldGenerators[i] = XamlFieldGenerator.CreateFieldGenerator(fields.Current);
            }

            return fieldGenerators;
        }
        #endregion Private Methods

        #region Protected Methods
        /// <summary>
        /// Performs the layout.
        /// </summary>
        /// <param name="layoutElement">The layout element.</param>
        protected virtual void PerformLayout(XElement layoutElement)
        {
            // All child groups come before the fields, so fields always show after nested groups
            // in the generated layout.
            foreach(var contentGenerator in this.ContentGenerators)
            {
                XElement generatedElement = contentGenerator.GenerateElement();
                layoutElement.Add(generatedElement);
            }

            foreach(var fieldGenerator in this.FieldGenerators)
            {
                XElement generatedElement = fieldGenerator.GenerateElement();
                layoutElement.Add(generatedElement);
            }
        }
        #endregion
    }
}
