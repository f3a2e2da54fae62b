/*
 * Performs byte-wide register reads and writes over SPI through an attached handler. Each transfer
 * starts with an instruction that holds a read flag and the address, laid out according to the
 * settings, and each write adds one data byte. Settings changes are copied to the handler as they
 * happen. With no handler attached, writes are dropped and reads return 0.
 */
using System;
using System.Linq;

using DortaTor.Hardware.Protocols.Spi;

namespace DortaTor.Hardware.Protocols.Spi
{
	public class HscSpiProtocol : Registers.IRegisterProtocol
	{
		public HscSpiProtocol()
			: this(new HscSpiSettings())
		{
		}

		public HscSpiProtocol(HscSpiSettings settings)
		{
			m_settings = settings;
			// The subscription makes every settings change copy the connection and chip select
			// into the attached handler again.
			m_settings.PropertyChanged += _settings_PropertyChanged;
		}

		public HscSpiSettings Settings
		{
			get { return m_settings; }
		}

		public void Write(int address, byte data)
		{
			var instruction = _BuildInstruction(false, address, 1);
			var buffer = _BuildData(data);

			var writeData = instruction + buffer;
						
			if(m_handler != null)
                m_handler.Write(writeData.ToBytes());
		}

		public byte Read(int address)
		{
			var instruction = _BuildInstruction(true, address, 1);

			if(m_handler != null)
			{
				// Asks for one byte back; the reply goes through _BuildData, so an LSB-first reply
				// is bit-reversed into normal order.
				var readData = m_handler.Read(instruction.ToBytes(), 1);
				return _BuildData(readData).ToBytes()[0];
			}

			// Returned when no handler is attached, which looks the same as a register that holds
			// zero.
			return 0;
		}

		/// <summary>
		/// With the default 16-bit instruction and non-standard addressing, bit 15 is the read
		/// flag, bits 14-13 hold the length code and bits 12-0 hold the address; when standardized,
		/// bits 14-0 all hold the address.
		/// </summary>
		private Common.BitVector _BuildInstruction(bool isRead, int address, int dataLength)
		{
			int instLength = m_settings.InstructionLength;

			// Build the instruction.
			var inst = new Common.BitVector(instLength);

			// First bit is always the read/write bit.
			var readBit = Common.BitVector.CreateSection(instLength - 1);
			inst[readBit] = isRead;

			// Get the W1 and W0 bits if we're using non-standard addressing.
			if(!m_settings.IsStandardized)
			{
                // L1 and L0 should be equal to the data byte length - 1
				var lengthBits = Common.BitVector.CreateSection(instLength - 2, instLength - 3);
                // The length code is clamped to 3, so one byte gives 0 and five bytes still give
                // 3.
                inst[lengthBits] = Math.Min(dataLength - 1, 3);

                // The remaining bits hold the address
                var addressBits = Common.BitVector.CreateSection(instLength - 4, 0);
                inst[addressBits] = address;
            }
            else
            {
                // All bits after the read/write bit hold the address
                var addressBits = Common.BitVector.CreateSection(instLength - 2, 0);
                inst[addressBits] = address;
            }


			return _FormatVector(inst);
		}

		private Common.BitVector _BuildData(params byte[] data)
		{
			return _FormatVector(new Common.BitVector(data));
		}

		private Common.BitVector _FormatVector(Common.BitVector data)
		{
			// With LsbFirst, each vector passed here is reversed on its own, so the instruction
			// and the data flip separately.
			if(m_settings.LsbFirst)
				return data.Reverse();

			return data;
		}

		private void _settings_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			_InitializeHandler();
		}

		private void _InitializeHandler()
		{
			if(m_handler != null)
			{
                // The handler's Connection setter throws for unsupported types, so a settings
                // change can throw inside the PropertyChanged call.
                m_handler.Connection = m_settings.Connection;
                m_handler.ChipSelect = m_settings.ChipSelect;
			}
		}

		#region IProtocol

		public IProtocolHandler Handler
		{
			get { return m_handler; }
		}

		ProtocolSettings IProtocol.Settings
		{
			get { return m_settings; }
		}

		public IProtocolHandler AttachHandler(IProtocolHandlerFactory handlerFactory)
		{
			// A factory result that is not an HscSpiHandler leaves no handler attached and returns
			// null; any previous handler is replaced.
			m_handler = handlerFactory.CreateProtocolHandler(typeof(HscSpiHandler)) as HscSpiHandler;

			if(m_handler != null)
				_InitializeHandler();

			return m_handler;
		}

		public void RemoveHandler()
		{
			m_handler = null;
		}

		#endregion

		#region IDisplayInfo

		public string Name
		{
			get { return "SPI"; }
		}

		public string Description
		{
			get { return ""; }
		}

		#endregion

		#region IRegisterControllerFactory

		public Registers.IRegisterController CreateRegisterController()
		{
			return new _RegisterController(this);
		}

		private class _RegisterController : Registers.IRegisterController
		{
			public _RegisterController(HscSpiProtocol protocol)
			{
				m_protocol = protocol;
			}

			public void Write(Common.IRegister register)
			{
				m_protocol.Write(register.Address, (byte)register.Data);
			}

			public Common.BitVector Read(Common.IRegister register)
			{
				return new Common.BitVector(_REG_LENGTH, m_protocol.Read(register.Address));
			}

			#region Private Members

			private const int _REG_LENGTH = 8;

			private HscSpiProtocol m_protocol;

			#endregion
		}

		#endregion

		#region Private Members

		private HscSpiSettings m_settings;
		private HscSpiHandler m_handler;

		#endregion
	}
}
