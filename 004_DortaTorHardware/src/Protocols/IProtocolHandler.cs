/*
 * Contract for a protocol handler that exposes an identifier for its target.
 */
namespace DortaTor.Hardware.Protocols
{
	public interface IProtocolHandler
	{
		object TargetIdentifier { get; }
	}
}
