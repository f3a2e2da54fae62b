using System;
using System.Windows;
using System.Xml.Linq;

namespace DortaTor.Memory.Wpf.Resources
{
    /// <summary>
    /// This class exposes an API to the standard <see cref="ResourceDictionary"/> for the MemoryMap.
    /// </summary>
    public static class MemoryMapResourceProvider
    {
        #region Constructor

        /// <summary>
        /// Initializes the static members of the <see cref="MemoryMapResourceProvider"/> class.
        /// </summary>
        static MemoryMapResourceProvider()
        {
            // Pack URI for the resource dictionary compiled into this assembly; it fails at load
            // time if the assembly name or resource path changes.
            var uri = new Uri("pack://application:,,,/DortaTor.Memory.Wpf;component/Resources/Styles.xaml");
            // This runs on first use of the class, and if the load throws,
            // TypeInitializationException makes the whole class unusable from then on.
            MemoryMapResourceProvider.Resources = new ResourceDictionary() { Source = uri };

            // There is no error checking at this point.
            // It is assumed that this library will always have a Styles.xaml
        }
        #endregion Constructor

        #region Public Methods

        /// <summary>
        /// Gets the memory map control styles.
        /// </summary>
        /// <value>
        /// The memory map control styles.
        /// </value>
        public static ResourceDictionary Resources { get; private set; }

        /// <summary>
        /// Adds the style attribute.
        /// </summary>
        /// <param name="element">The element.</param>
        /// <param name="styleKey">The style key.</param>
        public static void AddStyleAttribute(XElement element, string styleKey)
        {
            // Keys not in the dictionary are skipped silently, so a misspelt key leaves the
            // control with no style and no error.
            if (MemoryMapResourceProvider.Resources.Contains(styleKey))
            {
                // NOTE: The string format is a flat out hack.
                //       There is no need to check for errors,
                //       as we have already verified that the 
                //       style key exists.

                string styleValue = string.Format("{{StaticResource ResourceKey={0}}}", 
                                                    styleKey);
                // The doubled braces in the format string emit literal braces, so key
                // "BitFieldCheckBoxStyle" becomes {StaticResource
                // ResourceKey=BitFieldCheckBoxStyle}, resolved when the markup is parsed.
                XAttribute styleAttribute = new XAttribute(XName.Get("Style"), styleValue);
                element.Add(styleAttribute);
            }
        }
        #endregion Public Methods
    }
}
