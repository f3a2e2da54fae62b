using System.ComponentModel;

namespace DortaTor.Hardware.Protocols.Spi
{
	/// <summary>
	/// DDS SPI settings
	/// </summary>
	public class DdsSpiSettings : ProtocolSettings, IChipSelector
	{
		private const int _INST_LENGTH = 8;

		private SpiConnection _connection;
		private bool _lsbFirst;
		private int _chipSelect;

		/// <summary>
		/// DDS SPI 3 wire settings
		/// </summary>
		public DdsSpiSettings() : this(SpiConnection.ThreeWire, false) { }
		/// <summary>
		/// Create SPI settings
		/// </summary>
		/// <param name="connection">Connection type</param>
		public DdsSpiSettings(SpiConnection connection) : this(connection, false) { }
		/// <summary>
		/// Create SPI settings
		/// </summary>
		/// <param name="connection">Connection type</param>
		/// <param name="lsbFirst">Send least significant bit first</param>
		public DdsSpiSettings(SpiConnection connection, bool lsbFirst)
		{
			_connection = connection;
			_lsbFirst = lsbFirst;
			// This goes through the property and raises a ChipSelect change, but no handler can be
			// attached during construction, so nobody receives it.
			ChipSelect = 0;
		}

		/// <summary>
		/// 3 wire or 4 wire
		/// </summary>
		public SpiConnection Connection
		{
			get { return _connection; }
			set
			{
				_connection = value;
				// Raised on every assignment, even when the value is unchanged, so listeners must
				// tolerate repeated notifications.
				OnPropertyChanged(new PropertyChangedEventArgs("Connection"));
			}
		}

		/// <summary>
		/// Always 8
		/// </summary>
		public int InstructionLength
		{
			// This is a fixed constant with no setter, so no change notification is ever raised
			// for it.
			get { return _INST_LENGTH; }
		}
		/// <summary>
		/// MSB first or LSB first
		/// </summary>
		public bool LsbFirst
		{
			get { return _lsbFirst; }
			set
			{
				_lsbFirst = value;
				OnPropertyChanged(new PropertyChangedEventArgs("LsbFirst"));
			}
		}
		/// <summary>
		/// Chip select to use
		/// </summary>
		public int ChipSelect
		{
			get { return _chipSelect; }
			set
			{
				_chipSelect = value;
				OnPropertyChanged(new PropertyChangedEventArgs("ChipSelect"));
			}
		}
	}
}
