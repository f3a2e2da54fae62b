/*
 * A chip-select contract, plus a protocol contract with settings and a handler that is attached
 * from a factory and later removed.
 */
using DortaTor.Common;

namespace DortaTor.Hardware.Protocols
{
    public interface IChipSelector
    {
        int ChipSelect { get; set; }
    }

	public interface IProtocol : IDisplayInfo
	{
		IProtocolHandler Handler { get; }

		ProtocolSettings Settings { get; }

		IProtocolHandler AttachHandler(IProtocolHandlerFactory handlerFactory);

		void RemoveHandler();
	}
}
