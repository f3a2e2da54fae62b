/*
 * Peripheral hardware contract covering connection state, identifiers and status-indicator
 * flashing, plus the factory that creates protocol handlers for the device.
 */
using DortaTor.Hardware.Products;
using DortaTor.Hardware.Protocols;

namespace DortaTor.Hardware.Peripheral
{
	public interface IPeripheralHardware : IHardware
	{
		bool IsConnected { get; }

		string Instance { get; }

		string UniqueID { get; }

		string SerialNumber { get; }

		void FlashStatusIndicator();

		IProtocolHandlerFactory HandlerFactory { get; }
	}
}
