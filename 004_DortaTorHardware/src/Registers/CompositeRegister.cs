/*
 * Composite bit field of the given length that also carries a register address, fixed at
 * construction and exposed through IRegister.
 */
using DortaTor.Common;
using DortaTor.Common.BitFields;

namespace DortaTor.Hardware.Registers
{
	public class CompositeRegister : CompositeBitField, IRegister
	{
		public CompositeRegister(string name, string description, int length, int address)
			: base(name, description, length)
		{
			m_address = address;
		}

		#region IRegister

		public int Address
		{
			get { return m_address; }
		}

		#endregion

		#region Private Members

		private int m_address;

		#endregion
	}
}
