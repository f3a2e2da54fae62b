/*
 * Contract for creating the controller that reads and writes ports.
 */
namespace DortaTor.Hardware.Ports
{
	public interface IPortControllerFactory
	{
		IPortController CreatePortController();
	}
}
