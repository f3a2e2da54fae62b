/*
 * Contract for reading and writing ports and for getting and setting their pin directions.
 */
using DortaTor.Common;

namespace DortaTor.Hardware.Ports
{
	public interface IPortController
	{
		BitVector Read(IPort port);

		void Write(IPort port);

		BitVector GetDirection(IPort port);

		void SetDirection(IPort port);
	}
}
