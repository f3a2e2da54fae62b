/*
 * Contract for creating a controller that reads and writes registers.
 */
using DortaTor.Common;
using DortaTor.Common.BitFields;

namespace DortaTor.Hardware.Registers
{
	public interface IRegisterControllerFactory
	{
		IRegisterController CreateRegisterController();
	}
}
