/*
 * Serves as the base for a family of products. It keeps the family description and a list of
 * product descriptions that subclasses fill. It turns a description or a hardware ID into a
 * concrete product through the abstract CreateProduct. The generic hardware interfaces are met by
 * casting to and from the product types.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DortaTor.Hardware.Products;

namespace DortaTor.Hardware.Products
{
    public abstract class ProductFamily : IHardwareFamily, IHardwareFactory, IProductFactory
    {
        private readonly ProductFamilyInfo _familyInfo;
        private readonly List<ProductInfo> _productInfoList;

        public abstract Product CreateProduct(ProductInfo productInfo);

        protected ProductFamily(ProductFamilyInfo familyInfo)
        {
            _familyInfo = familyInfo;
            _productInfoList = new List<ProductInfo>();
        }

        public ProductFamilyInfo FamilyInfo
        {
            get { return _familyInfo; }
        }

        public IEnumerable<ProductInfo> AllProductInfo
        {
            get { return _productInfoList; }
        }

        protected List<ProductInfo> ProductInfoList
        {
            get
            {
                return _productInfoList;
            }
        }

        #region ~ IProductFactory ~
        /// <summary>
        /// Takes the first description whose HardwareID equals the given ID, so with duplicate IDs
        /// the earliest one added wins. An unknown ID returns null without calling the subclass.
        /// </summary>
        public Product CreateProduct(string hardwareID)
        {
            ProductInfo productInfo = (from pi in _productInfoList
                                       where pi.HardwareID.Equals(hardwareID)
                                       select pi).FirstOrDefault();
            return (productInfo != null) ?
                CreateProduct(productInfo) : (Product)null;
        }
        #endregion
        #region ~ IHardwareFamily ~
        IHardwareFamilyInfo IHardwareFamily.FamilyInfo
        {
            get { return _familyInfo; }
        }

        IEnumerable<IHardwareInfo> IHardwareFamily.AllHardwareInfo
        {
            get { return from pi in AllProductInfo select (IHardwareInfo)pi; }
        }
        #endregion
        #region ~ IHardwareFactory ~
        IHardware IHardwareFactory.CreateHardware(IHardwareInfo hardwareInfo)
        {
            // Info that is not a ProductInfo reaches CreateProduct as null.
            return CreateProduct(hardwareInfo as ProductInfo);
        }
        #endregion
    }
}
