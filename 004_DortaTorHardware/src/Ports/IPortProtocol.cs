/*
 * A protocol that exposes its ports and can create a port controller.
 */
using System.Collections.Generic;

using DortaTor.Common;
using DortaTor.Hardware.Protocols;

namespace DortaTor.Hardware.Ports
{
	public interface IPortProtocol : IProtocol, IPortControllerFactory
	{
		IEnumerable<IPort> Ports { get; }
	}
}
