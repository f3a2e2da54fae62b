/*
 * Holds a list of product families and creates a product by handing its description to the family
 * that the description belongs to.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace DortaTor.Hardware.Products
{
    public sealed class ProductManager : IHardwareManager, IHardwareFactory, IProductFactory
    {
        private readonly List<ProductFamily> _families;

        /// <summary>
        /// The constructor is private, so instances can only be created inside this class.
        /// </summary>
        private ProductManager()
        {
            _families = new List<ProductFamily>();
        }

        public List<ProductFamily> Families
        {
            get { return _families; }
        }

        #region ~ IProductFactory ~
        /// <summary>
        /// Looks for the family equal to the description's Family and delegates to it, returning
        /// null if no registered family matches. A null description throws when its Family is read.
        /// </summary>
        public Product CreateProduct(ProductInfo productInfo)
        {
            foreach (ProductFamily productFamily in _families)
            {
                if (productFamily.Equals(productInfo.Family))
                    return productFamily.CreateProduct(productInfo);
            }
            return null;
        }
        #endregion

        #region ~ IHardwareFactory ~
        IHardware IHardwareFactory.CreateHardware(IHardwareInfo hardwareInfo)
        {
            return CreateProduct(hardwareInfo as ProductInfo);
        }
        #endregion

        #region ~ IHardwareManager ~
        IEnumerable<IHardwareFamily> IHardwareManager.Families
        {
            get { return from f in _families select (IHardwareFamily)f; }
        }
        #endregion
    }
}
