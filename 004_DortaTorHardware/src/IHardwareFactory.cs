/*
 * Contract for building a hardware object from its hardware information.
 */
namespace DortaTor.Hardware
{
	public interface IHardwareFactory
	{
		IHardware CreateHardware(IHardwareInfo hardwareInfo);
	}
}
