namespace DortaTor.Hardware.Protocols.Spi
{
	/// <summary>
	/// Defines the connection types for half-duplex and full-duplex SPI connections. 
	/// </summary>
	public enum SpiConnection
	{
		/// <summary>
		/// ThreeWire is half-duplex and FourWire is full-duplex.
		/// </summary>
		ThreeWire = 0x00,
		FourWire = 0x01
	}
	
}
