/*
 * Contract that creates a protocol handler of a requested type.
 */
using System;

namespace DortaTor.Hardware.Protocols
{
	public interface IProtocolHandlerFactory
	{
		IProtocolHandler CreateProtocolHandler(Type handlerType);
	}
}
