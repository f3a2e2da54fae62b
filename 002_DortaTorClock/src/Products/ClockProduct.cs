/*
 * Builds a clock product that registers SPI, I2C and GPIO protocols, with the GPIO protocol given
 * pin groups parsed from the product info's pin-loader XML element.
 */
using DortaTor.Common.Net;
using DortaTor.Hardware.Products;
using DortaTor.Hardware.Ports;
using DortaTor.Hardware.Protocols;
using DortaTor.Hardware.Protocols.Gpio;
using DortaTor.Hardware.Protocols.I2C;
using DortaTor.Hardware.Protocols.Spi;

namespace DortaTor.Clock.Products
{
    public class ClockProduct : Product
    {
        public ClockProduct(ClockProductInfo productInfo) : base(productInfo)
        {
            XPinGroupLoader loader = new XPinGroupLoader(productInfo.PinLoaderElement);
 
            ProtocolList.Add(new HscSpiProtocol());
            ProtocolList.Add(new HscI2CProtocol());
            ProtocolList.Add(new GpioProtocol(productInfo, loader.PinGroups));
        }
    }
}
