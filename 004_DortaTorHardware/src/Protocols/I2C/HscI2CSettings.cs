using System;

namespace DortaTor.Hardware.Protocols.I2C
{
    /// <summary>
    /// Contains settings for the I2C protocol.
    /// </summary>
    public class HscI2CSettings : ProtocolSettings
    {
        // --- FIELDS --- //

        private const Byte _DEFAULT_I2C_ADDRESS = 105;
        /// <summary>
        /// Must be one of the two speeds the I2CSpeed setter accepts. The constructors assign the
        /// field directly and skip that check.
        /// </summary>
        private const I2CSpeed _DEFAULT_I2C_SPEED = I2CSpeed.HIGH_SPEED;
        
        private Byte _I2CAddress;
        private I2CSpeed _I2C_Speed;
        private bool _standard; //field for the standard property
        // --- CONSTRUCTORS --- //

        /// <summary>
        /// Instantiates a <see cref="HscI2CSettings"/> with specified settings.
        /// </summary>
        public HscI2CSettings(Byte I2CAddress, I2CSpeed I2CSpeed)
        {
            // Constructors set the fields without raising PropertyChanged and without validating
            // the speed.
            _I2CAddress = I2CAddress;
            _I2C_Speed = I2CSpeed;
        }

        /// <summary>
        /// Instantiates a <see cref="HscI2CSettings"/> with default settings and specified I2C address as parameter.
        /// </summary>
        public HscI2CSettings(Byte I2CAddress) :
            this(I2CAddress, _DEFAULT_I2C_SPEED)
        {
        }

        /// <summary>
        /// Instantiates a <see cref="HscI2CSettings"/> with default settings.
        /// </summary>
        public HscI2CSettings() :
            this(_DEFAULT_I2C_ADDRESS, _DEFAULT_I2C_SPEED)
        {
        }

        // --- PROPERTIES --- //
        /// <summary>
        /// Gets or sets the address of the target I2C device.
        /// </summary>
        public Byte I2CAddress
        {
            get { return _I2CAddress; }
            set 
            {
                _I2CAddress = value;
                OnPropertyChanged(new System.ComponentModel.PropertyChangedEventArgs("I2CAddress"));
            }
        }
        /// <summary>
        /// Gets or sets the bus speed.
        /// </summary>
        public I2CSpeed I2CSpeed
        {
            get { return _I2C_Speed; }
            set
            {
                // Only standard and high speed are accepted; any other value throws, leaving the
                // current speed unchanged.
                if (value == I2CSpeed.STANDARD_SPEED || value == I2CSpeed.HIGH_SPEED)
                {

                    _I2C_Speed = value;
                    OnPropertyChanged(new System.ComponentModel.PropertyChangedEventArgs("I2CSpeed"));
                }
                else
                    throw new ArgumentException("Invalid I2C Speed");
            }
        }
        
        /// <summary>
        /// Gets or sets a value indicating whether the peripheral hardware is standardized.
        /// Standardized peripheral hardware cannot be used with other software or firmware.
        /// </summary>
        public bool IsStandardized
        {
            get { return _standard; }
            set { _standard = value; OnPropertyChanged(new System.ComponentModel.PropertyChangedEventArgs("IsStandardized")); }
        }
    }
}
