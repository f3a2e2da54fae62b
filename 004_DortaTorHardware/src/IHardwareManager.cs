/*
 * Contract that exposes the collection of hardware families the manager knows.
 */
using System.Collections.Generic;

using DortaTor.Common;

namespace DortaTor.Hardware
{
	public interface IHardwareManager
	{
		IEnumerable<IHardwareFamily> Families { get; }
	}
}
