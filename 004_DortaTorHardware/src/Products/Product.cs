/*
 * Serves as the abstract base for a concrete product. It keeps the product's description, exposes
 * it as hardware info, and holds a protocol list that subclasses fill through the protected
 * property.
 */
using System.Collections.Generic;
using DortaTor.Hardware.Protocols;

namespace DortaTor.Hardware.Products
{
    public abstract class Product : IHardware
    {
        private ProductInfo _productInfo;
        private List<IProtocol> _protocolList;

        protected Product(ProductInfo productInfo)
        {
            _productInfo = productInfo;
            _protocolList = new List<IProtocol>();
        }

        #region ~ IHardware ~
        public IEnumerable<IProtocol> Protocols
        {
            get { return ProtocolList; }
        }

        protected List<IProtocol> ProtocolList
        {
            get { return _protocolList; }
        }

        /// <summary>
        /// Returns the name from the product description, so a product displays by its name.
        /// </summary>
        public override string ToString()
        {
            return _productInfo.Name;
        }
        #endregion

        #region ~ IHardware ~
        public IHardwareInfo HardwareInfo
        {
            get { return _productInfo; }
        }
        #endregion
    }
}
