using System;
using System.Linq;
using DortaTor.Common;
using DortaTor.Hardware.Registers;
using DortaTor.Hardware.Ports;
using System.ComponentModel;

namespace DortaTor.Hardware.Protocols.Spi
{
    /// <summary>
    /// Represents a protocol for communicating with serial peripherals.
    /// </summary>
    public class DdsSpiProtocol : IRegisterProtocol
    {
        // --- FIELDS --- //

        private DdsSpiSettings _settings;
        private HscSpiHandler _handler;

        // --- CONSTRUCTORS --- //

        /// <summary>
        /// Instantiates a <see cref="DdsSpiProtocol"/> with default values.
        /// </summary>
        public DdsSpiProtocol()
            : this(new DdsSpiSettings())
        {
        }

        /// <summary>
        /// Instantiates a <see cref="DdsSpiProtocol"/> using the given settings.
        /// </summary>
        public DdsSpiProtocol(DdsSpiSettings settings)
        {
            _settings = settings;
            _settings.PropertyChanged += new PropertyChangedEventHandler(_settings_PropertyChanged);
        }

        // --- METHODS --- //
        
        /// <summary>
        /// Writes to the register address using the SPI protocol
        /// </summary>
        /// <param name="address"></param>
        /// <param name="dataVector"></param>
        public void Write(int address, BitVector dataVector)
        {
            BitVector instructionBits = _BuildInstruction(false, address);
            // The instruction goes before the data. With LsbFirst set, each part is reversed on
            // its own before they are joined, not the whole frame.
            BitVector frameBits = instructionBits + _FormatVector(dataVector);
            // frameBits.BitLength will always be a multiple of 8. We don't need zero padding.
            if (_handler != null)
                _handler.Write(frameBits.ToBytes());
        }

        /// <summary>
        /// Reads the register address using the SPI protocol
        /// </summary>
        /// <param name="address"></param>
        /// <param name="readLength"></param>
        public BitVector Read(int address, int readLength)
        {
            BitVector instructionBits = _BuildInstruction(true, address);
            if (_handler != null)
            {
                // readLength is a byte count, and each part is reversed on its own as in Write.
                byte[] data = _handler.Read(instructionBits.ToBytes(), readLength);
                return _BuildData(data);
            }
            // Returns 0 when no handler is attached, using the implicit conversion from int to
            // BitVector.
            return 0;      
        }
        
        private BitVector _BuildInstruction(bool isRead, int address)
        {
            int length_bits = _settings.InstructionLength;
            BitVector instruction = new BitVector(length_bits);
            // The top bit is the read flag. Bits length-3 to 0 hold the address, so bit length-2
            // is left at 0. For example, with a 16-bit instruction, bit 15 is the read flag and
            // bits 13..0 hold the address.
            BitVector.Section readBit = BitVector.CreateSection(length_bits - 1);
            BitVector.Section addressSection = BitVector.CreateSection(length_bits - 3, 0);
            instruction[readBit] = isRead;
            instruction[addressSection] = address;
            return _FormatVector(instruction);
        }

        private BitVector _BuildData(byte [] data)
        {
            return _FormatVector(new BitVector(data));
        }

        private BitVector _FormatVector(BitVector vector)
        {
            if (_settings.LsbFirst)
                return vector.Reverse();
            return vector;
        }

        private void _settings_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            _InitializeHandler();
        }

        /// <summary>
        /// Copies the connection and chip select onto the handler. This runs on attach and on every
        /// settings change, so a handler attached later still picks up the current values.
        /// </summary>
        private void _InitializeHandler()
        {
            if(_handler!=null)
            {
                _handler.Connection = _settings.Connection;
                _handler.ChipSelect = _settings.ChipSelect;
            }
        }

        // ---------- INTERFACE IMPLEMENTATIONS ---------- //

        /// <summary>
        /// Gets the handler if any is attached.
        /// </summary>
        public IProtocolHandler Handler { get { return _handler; } }

        /// <summary>
        /// Gets the settings.
        /// </summary>
        public ProtocolSettings Settings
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
            _handler = handlerFactory.CreateProtocolHandler(typeof(HscSpiHandler)) as HscSpiHandler;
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
            get { return "SPI"; }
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
        /// A <see cref="IRegisterController"/> implementation that can handle settings of type <see cref="DdsSpiProtocol"/>.
        /// </summary>
        private class _RegisterController : IRegisterController
        {
            private const int _BYTE_LENGTH = 8;
            private DdsSpiProtocol _protocol;

            public _RegisterController(DdsSpiProtocol protocol)
            {
                _protocol = protocol;
            }

            public void Write(IRegister register)
            {
                _protocol.Write(register.Address, register.Data);
            }

            public BitVector Read(IRegister register)
            {
                // The data length in bits is divided by 8 to get whole bytes; any leftover bits
                // below a full byte are not read.
                return _protocol.Read(register.Address, register.Data.Length/_BYTE_LENGTH);
            }
        }
    }
}
