/*
 * Simple bit field with a fixed register address and default data.
 */
using DortaTor.Common;
using DortaTor.Common.BitFields;

namespace DortaTor.Hardware.Registers
{
	public class SimpleRegister : SimpleBitField, IRegister
	{
		/// <summary>
		/// Without a name, the address becomes the name as eight uppercase hex digits, so address
		/// 26 gives "0x0000001A", and the description is empty.
		/// </summary>
		public SimpleRegister(int address, BitVector defaultData)
			: this(string.Format("0x{0:X8}", address), "", address, defaultData)
		{
		}

		public SimpleRegister(string name, string description, int address, BitVector defaultData)
			: base(name, description, defaultData)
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
