/*
 * Base for SPI handlers that holds the connection type and chip select, while subclasses perform
 * the byte transfers.
 */
using System;

namespace DortaTor.Hardware.Protocols.Spi
{
	public abstract class HscSpiHandler : IProtocolHandler, IChipSelector
	{
        /// <summary>
        /// Starts as four-wire with chip select 0; the field is set directly, so SupportsConnection
        /// is not checked for this default.
        /// </summary>
        protected HscSpiHandler()
        {
            m_connection = SpiConnection.FourWire;
			this.ChipSelect = 0;
        }

        public SpiConnection Connection
        {
			get { return m_connection; }
			set 
			{ 
				if(this.SupportsConnection(value))
					m_connection = value;
				else
					throw new ArgumentException("SPI connection type not supported by hardware.");
			}
        }

        /// <summary>
        /// Both defined types pass here; an override that rejects one makes the Connection setter
        /// throw ArgumentException.
        /// </summary>
        public virtual bool SupportsConnection(SpiConnection connection)
        {
            return connection == SpiConnection.ThreeWire || connection == SpiConnection.FourWire;
        }

        public abstract byte[] Read(byte[] writeData, int readLength);
        public abstract void Write(byte[] writeData);

        public object TargetIdentifier
        {
            get { return null; }
        }

        public int ChipSelect
        {
            get;
            set;
        }

        private SpiConnection m_connection;
	}
}
