/*
 * SPI settings that raise PropertyChanged on every assignment, even when the value is unchanged,
 * which HscSpiProtocol uses to resync its handler. The defaults are three-wire, 16-bit
 * instructions, MSB first, chip select 0 and non-standard addressing.
 */
using System;
using System.ComponentModel;

namespace DortaTor.Hardware.Protocols.Spi
{
	public class HscSpiSettings : ProtocolSettings, IChipSelector
	{
        private const int _DEFAULT_INST_LENGTH = 16;

		public HscSpiSettings()
			: this(SpiConnection.ThreeWire, _DEFAULT_INST_LENGTH, false)
		{
		}

		public HscSpiSettings(SpiConnection connection)
			: this(connection, _DEFAULT_INST_LENGTH, false)
		{
		}

		/// <summary>
		/// The values go through the setters, so an instruction length other than 8 or 16 throws
		/// here, and events fire before anyone can have subscribed.
		/// </summary>
		public HscSpiSettings(SpiConnection connection, int instructionLength, bool lsbFirst)
		{
			this.Connection = connection;
			this.InstructionLength = instructionLength;
			this.LsbFirst = lsbFirst;
            this.ChipSelect = 0;
		}

		public SpiConnection Connection
		{
			get { return m_connection; }
			set 
			{ 
				m_connection = value;
				OnPropertyChanged(new PropertyChangedEventArgs("Connection"));
			}
		}

		public int InstructionLength
		{
			get { return m_instructionLength; }
			set 
			{
				// Only 8 and 16 are accepted; a rejected value keeps the previous length and
				// raises no event.
				if(value == 8 || value == _DEFAULT_INST_LENGTH)
				{
					m_instructionLength = value;
					OnPropertyChanged(new PropertyChangedEventArgs("InstructionLength"));
				}
				else
					throw new ArgumentException("Instruction length must be 8 or 16 bits.");
			}
		}

		public bool LsbFirst
		{
			get { return m_lsbFirst; }
			set 
			{ 
				m_lsbFirst = value;
				OnPropertyChanged(new PropertyChangedEventArgs("LsbFirst"));
			}
		}

        /// <summary>
        /// When false, the instruction reserves two length bits below the read flag; when true,
        /// every bit after the read flag is address.
        /// </summary>
        public bool IsStandardized
        {
            get { return m_standard; }
            set 
            { 
                m_standard = value;
                OnPropertyChanged(new PropertyChangedEventArgs("IsStandardized"));
            }
        }

        public int ChipSelect
        {
            get { return m_chipSelect; }
            set 
            { 
                m_chipSelect = value;
                OnPropertyChanged(new PropertyChangedEventArgs("ChipSelect"));
            }
        }

        #region Private Members

		private SpiConnection m_connection;
		private int m_instructionLength;
        private bool m_lsbFirst;
		private int m_chipSelect;
        private bool m_standard;

		#endregion
	}
}
