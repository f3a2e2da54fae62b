using System;
using System.IO;
using System.Xml.Linq;

using DortaTor.Memory.Wpf.Resources;
using DortaTor.Memory.Wpf.ViewModels;

namespace DortaTor.Memory.Wpf.Generators.Content
{
    /// <summary>
    /// An <see cref="IXamlElementGenerator"/> responsible for generating <see cref="System.Windows.Controls.UserControl"/>
    /// elements.
    /// </summary>
    public class XamlUserControlGenerator : XamlContentGenerator
    {
        #region Private Fields

        private static string _CopyrightTemplate = "\r\n******************************************************************************\r\n* Copyright (c) {0} Example Corp.  All Rights Reserved.\r\n* This software is proprietary and confidential to Example Corp.\r\n* and its licensors.\r\n* Unauthorized copying of this file is strictly prohibited.\r\n* Contents are proprietary and confidential.\r\n******************************************************************************\r\n";
        /// <summary>
        /// The year is taken once, when the type is first used, so it stays fixed for the rest of
        /// the process.
        /// </summary>
        private static string _Copyright = string.Format(_CopyrightTemplate, DateTime.Today.Year);
        /// <summary>
        /// The same text is wrapped as an XML comment for the markup file and as a block comment
        /// for the code-behind file.
        /// </summary>
        private static string _XamlCopyright = string.Format("<!--{0}-->\n", _Copyright);
        private static string _CodeCopyright = string.Format("/*{0}*/", _Copyright);

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new <see cref="XamlUserControlGenerator"/>.
        /// </summary>
        /// <param name="viewModel">The <see cref="FunctionalGroupViewModel"/> that defines the user control.</param>
        public XamlUserControlGenerator(FunctionalGroupViewModel viewModel)
            : base("UserControl")
        {
            ViewModel = viewModel;
            // A missing limit (-1) falls back to 800 by 600. This means a user control always
            // receives both MaxWidth and MaxHeight.
            MaxWidth = ((ViewModel.WrappedGroup.MaxWidth != -1) ? ViewModel.WrappedGroup.MaxWidth : 800);
            MaxHeight = ((ViewModel.WrappedGroup.MaxHeight != -1) ? ViewModel.WrappedGroup.MaxHeight : 600);

            var resources = MemoryMapResourceProvider.Resources;
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets or sets the maximum width of the <see cref="UserControl"/> to be generated.
        /// </summary>
        public double MaxWidth { get; set; }

        /// <summary>
        /// Gets or sets the maximum height of the <see cref="UserControl"/> to be generated.
        /// </summary>
        public double MaxHeight { get; set; }

        #endregion

        #region Protected Methods

        /// <inheritdoc />
        protected sealed override void AddDataContextAttribute(XElement contentElement)
        {

        }

        /// <inheritdoc />
        protected override void ProcessContentElement(XElement contentElement)
        {
            // This override does not call the base method. The limits come from these properties,
            // which the constructor seeded with the group's values or the defaults, so each
            // attribute is written once.
            XAttribute maxWidth = new XAttribute("MaxWidth", MaxWidth);
            XAttribute maxHeight = new XAttribute("MaxHeight", MaxHeight);
            contentElement.Add(maxWidth, maxHeight);

            _AddResourcesElement(contentElement);
        }

        /// <summary>
        /// Adds the content element's resource section.
        /// </summary>
        /// <param name="contentElement">The content element to add.</param>
        private void _AddResourcesElement(XElement contentElement)
        {
            XNamespace ns = Resources.Namespaces.DefaultNamespace;
            XElement resources = new XElement(ns + string.Format("{0}.Resources", contentElement.Name.LocalName));

            XElement resourceDictionary = new XElement(ns + "ResourceDictionary");
            XAttribute resourceSource = new XAttribute("Source", Resources.MemoryMapResourceProvider.Resources.Source.AbsoluteUri);
            resourceDictionary.Add(resourceSource);

            resources.Add(resourceDictionary);
            contentElement.Add(resources);
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Writes the class (.xaml and .xaml.cs files) to disk.
        /// </summary>
        /// <param name="directory">The directory to write to.</param>
        /// <param name="ns">The namespace of the class.</param>
        public void WriteClassFiles(string directory, string ns)
        {
            // The class name drives both file names and the x:Class value, so both files describe
            // the same class.
            string className = _GetClassName();
            string xamlFile = Path.Combine(directory, string.Format("{0}.xaml", className));
            // The code file name is the markup file name plus ".cs", for example
            // "RxCtrlView.xaml.cs".
            string codeFile = string.Format("{0}.cs", xamlFile);

            _WriteXamlFile(xamlFile, className, ns);
            _WriteCodeFile(codeFile, className, ns);
        }

        /// <summary>
        /// Gets the name of the class to create.
        /// </summary>
        /// <returns>The name of the class to create.</returns>
        private string _GetClassName()
        {
            string name = string.Empty;

            // Each underscore-separated part is capitalised and joined. For example, "rx_ctrl"
            // becomes "RxCtrl" and then "RxCtrlView". An empty part, such as one produced by a
            // leading or doubled underscore, is skipped.
            string[] split = ViewModel.Name.Split(new[] { '_' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string element in split)
            {
                name += element.Substring(0, 1).ToUpper() + element.Substring(1);
            }

            return string.Format("{0}View", name);    // "View" is added to prevent potential class name collisions.
        }

        /// <summary>
        /// Writes the XAML file to disk.
        /// </summary>
        /// <param name="fileName">The name of the file to write.</param>
        /// <param name="className">The name of the class to create.</param>
        /// <param name="ns">The namespace to place the class in.</param>
        private void _WriteXamlFile(string fileName, string className, string ns)
        {
            XElement root = GenerateElement();
            XNamespace x = Namespaces.XamlNamespace;
            XAttribute xDef = new XAttribute(XNamespace.Xmlns + "x", x.NamespaceName);
            // x:Class binds the markup to the partial class in the code-behind file. It uses the
            // same ns and className, so the two files compile together.
            XAttribute classDef = new XAttribute(x + "Class", string.Format("{0}.{1}", ns, className));

            root.Add(xDef, classDef);

            // The comment is prepended as raw text ahead of the root element. DisableFormatting
            // writes the element on a single line.
            string data = _XamlCopyright + root.ToString(SaveOptions.DisableFormatting);
            // StreamWriter overwrites any existing file at this path.
            StreamWriter writer = new StreamWriter(fileName);
            writer.Write(data);
            writer.Close();
        }

        /// <summary>
        /// Writes the C# code-behind document to disk.
        /// </summary>
        /// <param name="fileName">The name of the file to write.</param>
        /// <param name="className">The name of the class to create.</param>
        /// <param name="ns">The namespace to place the class in.</param>
        private void _WriteCodeFile(string fileName, string className, string ns)
        {
            const string template = "\r\n$copyright$\r\nusing System.Windows.Controls;\r\n\r\nnamespace $namespace$\r\n{\r\n    /// <summary>\r\n    /// Auto-generated definition for <see cref=$qt$$classname$$qt$/>.\r\n    /// </summary>\r\n    public partial class $classname$ : UserControl\r\n    {\r\n        /// <summary>\r\n        /// Initializes a new <see cref=$qt$$classname$$qt$/>.\r\n        /// </summary>\r\n        public $classname$()\r\n        {\r\n            InitializeComponent();\r\n        }\r\n    }\r\n}\r\n";

            string codeFile = template;
            codeFile = codeFile.Replace("$namespace$", ns);
            codeFile = codeFile.Replace("$classname$", className);
            // $qt$ becomes a double quote, which produces cref="ClassName" in the generated
            // documentation comment.
            codeFile = codeFile.Replace("$qt$", "\"");
            codeFile = codeFile.Replace("$copyright$", _CodeCopyright);

            StreamWriter writer = new StreamWriter(fileName);
            writer.Write(codeFile);
            writer.Close();
        }

        #endregion
    }
}
