/*
 * Hardware description that ties a hardware ID to its family and its display data.
 */
using DortaTor.Common;

namespace DortaTor.Hardware
{
	public interface IHardwareInfo : IDisplayInfo, IExternalResourceProvider
	{
		IHardwareFamily Family { get; }

		string HardwareID { get; }
	}
}
