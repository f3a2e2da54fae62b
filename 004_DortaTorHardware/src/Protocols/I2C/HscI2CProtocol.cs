using System.Linq;
using DortaTor.Common;
using DortaTor.Hardware.Registers;
using DortaTor.Hardware.Ports;
using System.ComponentModel;

namespace DortaTor.Hardware.Protocols.I2C
{
    /// <summary>
    /// Represents a protocol for communicating with I2C peripherals.
    /// </summary>
    public class HscI2CProtocol : IRegisterProtocol
    {
        // ---------- FIELDS ---------- //

        const int _INSTRUCTION_LENGTH = 16;

        private HscI2CSettings _settings;
        private HscI2CHandler _handler;

        // ---------- CONSTRUCTORS ---------- //

        /// <summary>
        /// Instantiates a <see cref="HscI2CProtocol"/> with default values.
        /// </summary>
        public HscI2CProtocol()
            : this(new HscI2CSettings())
        {
        }

        /// <summary>
        /// Instantiates a <see cref="HscI2CProtocol"/> using the given settings.
        /// </summary>
        public HscI2CProtocol(HscI2CSettings settings)
        {
            _settings = settings;
            _settings.PropertyChanged += new PropertyChangedEventHandler(_settings_PropertyChanged);
        }

        // ---------- PROPERTIES ---------- //

        /// <summary>
        /// Gets the I2C settings.
        /// </summary>
        public HscI2CSettings Settings { get { return _settings; } }
        
        // ---------- METHODS ---------- //
        /// <summary>
        /// Writes to the I2c address using the I2C protocol
        /// </summary>
        /// <param name="address"></param>
        /// <param name="data"></param>
        public void Write(int address, byte data)
        {
            // A write frame is three bytes: the high and low bytes of the 16-bit register address,
            // followed by one data byte.
            long transactionLength = 3;
            BitVector instructionBytes = _BuildInstruction(false, address);
            BitVector dataBits = _BuildData(data);
            byte[] bits = new byte[transactionLength];
            byte[] bytes = new byte[transactionLength];

            // The two bytes from ToBytes are swapped so the high address byte goes first. For
            // example, address 0x0102 is sent as 01 02 if ToBytes returns the low byte first.
            bits = instructionBytes.ToBytes();
            bytes[0] = bits[1];
            bytes[1] = bits[0];
            bits = dataBits.ToBytes();
            bytes[2] = bits[0];

            // With no handler attached the write is silently dropped.
            if (_handler != null)
                _handler.Write(_settings.I2CAddress, bytes);
        }

        /// <summary>
        /// Reads the I2C address using the I2C protocol
        /// </summary>
        /// <param name="address"></param>
        public byte Read(int address)
        {
            // A read sends only the two address bytes, in the same swapped order as Write, and
            // then asks for exactly one byte back.
            long transactionLength = 2;
            BitVector instrBytes = _BuildInstruction(true, address);
            byte[] bits = new byte[transactionLength];
            byte[] bytes = new byte[transactionLength];
            bits = instrBytes.ToBytes();
            bytes[0] = bits[1];
            bytes[1] = bits[0];

            if (_handler != null)
            {
                byte[] data = _handler.Read(_settings.I2CAddress, bytes, 1);
                // Only the first returned byte is used.
                return _BuildData(data).ToBytes()[0];
            }
            // Returns 0 when no handler is attached, which looks the same as reading a register
            // whose value is 0.
            return 0;     
        }
        /// <summary>
        /// Sets the I2C speed.
        /// </summary>
        /// <param name="speed"></param>
        public void SetSpeed(I2CSpeed speed)
        {
            if (_handler != null)
                _handler.SetSpeed(speed);
        }
        /// <summary>
        /// Gets the I2C speed.
        /// </summary>
        /// <returns></returns>
        public int GetSpeed()
        {
            if (_handler != null)
            {
                return _handler.GetSpeed();
            }
            // No handler is attached. The code is negative, so it reads as a failure under the
            // Ping return convention.
            return (int)ERRORS.ERROR_NO_HANDLE;
        }
        /// <summary>
        /// Pings the device attached to the specified address.
        /// </summary>
        /// <param name="i2cAddress">The address to ping.</param>
        /// <returns></returns>
        public int Ping(byte i2cAddress)
        {
            if (_handler != null)
            {
                return _handler.Ping(i2cAddress);
            }
            return (int)ERRORS.ERROR_NO_HANDLE;
        }

        /// <summary>
        /// isRead is not encoded here. Read and write instructions differ only by frame length, and
        /// all 16 bits carry the address.
        /// </summary>
        private BitVector _BuildInstruction(bool isRead, int address)
        {
            int length_bits = _INSTRUCTION_LENGTH;
            BitVector instruction = new BitVector(length_bits);
            BitVector.Section addressSection = BitVector.CreateSection(length_bits - 1, 0);
            instruction[addressSection] = address;
            return _FormatVector(instruction);
        }

        private BitVector _BuildData(params byte [] data)
        {
            return _FormatVector(new BitVector(data));
        }

        /// <summary>
        /// Returns the vector unchanged, so I2C frames are never bit-reversed, unlike the SPI path.
        /// </summary>
        private BitVector _FormatVector(BitVector vector)
        {
            return vector;
        }

        /// <summary>
        /// Any settings change, including I2CAddress, goes through here, because Write and Read
        /// read the address from the settings on every call.
        /// </summary>
        private void _settings_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            _InitializeHandler();
        }

        private void _InitializeHandler()
        {
        }

        // ---------- INTERFACE IMPLEMENTATIONS ---------- //

        /// <summary>
        /// Gets the handler if any is attached.
        /// </summary>
        public IProtocolHandler Handler { get { return _handler; } }

        ProtocolSettings IProtocol.Settings
        {
            get
            {
                return _settings;
            }
        }

        /// <summary>
        /// Attempts to create an appropriate <see cref="IProtocolHandler"/> from the given factory.
        /// </summary>
        /// <param name="handlerFactory">The <see cref="IProtocolHandlerFactory"/> from which a handler will be derived.</param>
        /// <returns>
        /// An appropriate <see cref="IProtocolHandler"/> implementation or null if no such implementation was found in the factory.
        /// </returns>
        public IProtocolHandler AttachHandler(IProtocolHandlerFactory handlerFactory)
        {
            // The cast gives null if the factory returns some other handler type, and that also
            // replaces any handler that was attached before.
            _handler = handlerFactory.CreateProtocolHandler(typeof(HscI2CHandler)) as HscI2CHandler;
            if (_handler != null) // found a matching handler instance
                _InitializeHandler();
            return _handler;
        }

        /// <summary>
        /// Removes the current protocol handler.
        /// </summary>
        public void RemoveHandler()
        {
            _handler = null;
        }

        /// <summary>
        /// Gets the protocol's name.
        /// </summary>
        public string Name
        {
            get { return "I2C"; }
        }

        /// <summary>
        /// Gets the protocol's description.
        /// </summary>
        public string Description
        {
            get { return ""; }
        }

        /// <summary>
        /// Creates an appropriate register controller for this protocol.
        /// </summary>
        /// <returns>An <see cref="IRegisterController"/> that communicates through this protocol.</returns>
        public IRegisterController CreateRegisterController()
        {
            return new _RegisterController(this);
        }

        /// <summary>
        /// A <see cref="IRegisterController"/> implementation that can handle settings of type <see cref="HscI2CProtocol"/>.
        /// </summary>
        private class _RegisterController : IRegisterController
        {
            /// <summary>
            /// I2C registers here are always one byte wide, whatever register.Data holds.
            /// </summary>
            private const int _REG_LENGTH = 8;
            private HscI2CProtocol _protocol;

            public _RegisterController(HscI2CProtocol protocol)
            {
                _protocol = protocol;
            }

            public void Write(IRegister register)
            {
                // The cast keeps only the low 8 bits of the register data.
                _protocol.Write(register.Address, (byte)register.Data);
            }

            public BitVector Read(IRegister register)
            {
                return new BitVector(_REG_LENGTH , new byte[] { _protocol.Read(register.Address) });
            }
        }
    }
}
