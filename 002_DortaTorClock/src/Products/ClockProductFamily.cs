/*
 * Defines the CLOCK product family. Its constructor turns each ClockProductInfo element under
 * HardwareInfoList in an embedded XML resource into product info, and CreateProduct builds a
 * ClockProduct from one of those infos.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Reflection;
using System.Xml;
using System.Xml.Linq;

using DortaTor.Common.Net;
using DortaTor.Hardware.Products;

namespace DortaTor.Clock.Products
{
    public class ClockProductFamily : ProductFamily
    {
        public ClockProductFamily() : base(new ProductFamilyInfo("CLOCK", "Clock Generation and Distribution", "", null))
        {
            Type type = GetType();
            Assembly assembly = Assembly.GetAssembly(type);
            // GetManifestResourceStream(Type, string) qualifies the name with the type's
            // namespace, so the XML must be embedded as
            // DortaTor.Clock.Products.ClockProductFamily.xml.
            XmlReader xmlReader = XmlReader.Create(assembly.GetManifestResourceStream(type, "ClockProductFamily.xml"));
            XElement root = XElement.Load(xmlReader);

            if (root != null)
            {
                XElement productInfoListElement = root.Element("HardwareInfoList");

                ProductInfoList.AddRange(productInfoListElement.Elements("ClockProductInfo").Select(
                    e => (ProductInfo)new ClockProductInfo(this, e)
                    ));
            }
        }

        public override Product CreateProduct(ProductInfo productInfo)
        {
            // The as cast yields null for info that isn't a ClockProductInfo, and the ClockProduct
            // constructor then fails reading PinLoaderElement.
            return new ClockProduct(productInfo as ClockProductInfo);
        }
    }
}
