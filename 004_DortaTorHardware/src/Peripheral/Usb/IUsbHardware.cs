/*
 * USB peripheral contract that adds a bus speed; High shares HiSpeed's value.
 */
using DortaTor.Hardware.Protocols;

namespace DortaTor.Hardware.Peripheral.Usb
{
	public enum UsbSpeed
	{
		Original = 0,
		HiSpeed = 1,
		High = HiSpeed,
	}

	public interface IUsbHardware : IPeripheralHardware
	{
		UsbSpeed Speed { get; }
	}
}
