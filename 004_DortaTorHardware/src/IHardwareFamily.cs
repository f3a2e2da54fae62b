/*
 * Contracts that link a hardware family's identity and display information to the hardware entries
 * it lists.
 */
using System.Collections.Generic;

using DortaTor.Common;

namespace DortaTor.Hardware
{
	public interface IHardwareFamilyInfo : IDisplayInfo, IExternalResourceProvider
	{
		string FamilyID { get; }
	}

	public interface IHardwareFamily
	{
		IHardwareFamilyInfo FamilyInfo { get; }

		IEnumerable<IHardwareInfo> AllHardwareInfo { get; }
	}
}
