/*
 * Describes one product within a family: its hardware ID, name, description and an optional web
 * page. It can be built from values or from an XML element. It links back to the family that owns
 * it, and the factories use that link to pick which family creates the product.
 */
using System;
using System.Xml.Linq;
using DortaTor.Common;
using DortaTor.Common.Net;
using DortaTor.Common.Xml;

namespace DortaTor.Hardware.Products
{
    public class ProductInfo : IHardwareInfo
    {
        private string _hardwareID;
        private string _name;
        private string _description;
        private WebResource _productPage;
        private ProductFamily _family;

        public ProductInfo(ProductFamily family, string hardwareID, string name,
            string description, WebResource productPage)
        {
            _family = family;
            _hardwareID = hardwareID;
            _name = name;
            _description = description;
            _productPage = productPage; 
        }

        /// <summary>
        /// When only a hardware ID is given, the ID doubles as the name, the description is empty,
        /// and there is no product page.
        /// </summary>
        public ProductInfo(ProductFamily family, string hardwareID) :
            this(family, hardwareID, hardwareID, "", null)
        {
        }

        /// <summary>
        /// Reads HardwareID and defaults Name to that ID and Description to empty. Built this way,
        /// a product never has a product page.
        /// </summary>
        public ProductInfo(ProductFamily family, XElement element)
        {
            _family = family;
            _hardwareID = XAttributeReader.ReadString(element, "HardwareID");
            _name = XAttributeReader.ReadString(element, "Name", _hardwareID);
            _description = XAttributeReader.ReadString(element, "Description", "");
            _productPage = null;
        }

        public ProductFamily Family
        {
            get { return _family; }
        }

        public WebResource ProductPage
        {
            get { return _productPage; }
        }        

        #region ~ IHardwareInfo ~
        IHardwareFamily IHardwareInfo.Family
        {
            get { return _family; }
        }

        public string HardwareID
        {
            get { return _hardwareID; }
        }

        public string Name
        {
            get { return _name; }
        }

        public string Description
        {
            get { return _description; }
        }
        #endregion

        #region ~ IExternalResourceProvider ~
        public virtual IExternalResource GetExternalResource(Type resourceType)
        {
            // Returns the product page only for a request of exactly the WebResource type; any
            // other type gets null.
            if (resourceType.Equals(typeof(WebResource))) return _productPage;
            return null;
        }
        #endregion
    }
}
