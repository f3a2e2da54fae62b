/*
 * Contract that maps a set of pin groups for a particular hardware item.
 */
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace DortaTor.Hardware.Ports
{
	public interface IPinMapper
	{
		IEnumerable<PinGroup> MapPins(IHardwareInfo hardwareInfo, IEnumerable<PinGroup> pinGroups);
	}
}
