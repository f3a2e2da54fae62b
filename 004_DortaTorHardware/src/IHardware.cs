/*
 * Contract for a hardware object that exposes its descriptive hardware information.
 */
using DortaTor.Common;

namespace DortaTor.Hardware
{
	public interface IHardware
	{
		IHardwareInfo HardwareInfo { get; }
	}
}
