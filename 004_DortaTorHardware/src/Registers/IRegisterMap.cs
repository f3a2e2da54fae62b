/*
 * Named register map that exposes the registers it holds.
 */
using System.Collections.Generic;

using DortaTor.Common;

namespace DortaTor.Hardware.Registers
{
	public interface IRegisterMap : IDisplayInfo
	{
		IEnumerable<IRegister> Registers { get; }
	}
}
