/*
 * Contract for listing connected hardware, which is rescanned when a refresh is called.
 */
using System.Collections.Generic;

namespace DortaTor.Hardware
{
	public interface IHardwareFinder
	{
		IEnumerable<IHardware> ConnectedHardware { get; }

		void RefreshHardware();
	}
}
