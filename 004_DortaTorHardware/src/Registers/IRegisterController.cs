/*
 * Contract for reading a register's bits and for writing a register.
 */
using DortaTor.Common;
using DortaTor.Common.BitFields;

namespace DortaTor.Hardware.Registers
{
	public interface IRegisterController
	{
		BitVector Read(IRegister register);

		void Write(IRegister register);
	}
}
