/*
 * Holds clock product info together with its XPinGroupLoader child element, which ClockProduct
 * hands to its pin-group loader.
 */
using System.Xml.Linq;

using DortaTor.Common.Net;
using DortaTor.Hardware.Products;

namespace DortaTor.Clock.Products
{
    public class ClockProductInfo : ProductInfo
    {
        #region Fields
        XElement _pinLoaderElement;
        #endregion

        #region Constructors
        public ClockProductInfo(ClockProductFamily family, XElement element) : base(family, element)
        {
            XNamespace pinLoaderNamespace = "DortaTor/Hardware/Ports/XPinGroupLoader.xsd";
            // The lookup matches only that element name in the pin-loader namespace; if none
            // exists, Element returns null and PinLoaderElement is null.
            _pinLoaderElement = element.Element(pinLoaderNamespace + "XPinGroupLoader");
        }
        #endregion

        #region Properties
        public XElement PinLoaderElement { get { return _pinLoaderElement; } }
        #endregion
    }
}
