using DortaTor.Hardware.Protocols;

namespace DortaTor.Hardware.Registers
{
	/// <summary>
	/// A protocol that can create controllers for registers.
	/// </summary>
	public interface IRegisterProtocol : IProtocol, IRegisterControllerFactory
	{
	}
}
