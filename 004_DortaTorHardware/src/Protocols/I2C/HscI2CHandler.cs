namespace DortaTor.Hardware.Protocols.I2C
{
    /// <summary>
    /// Defines how I2C data transfer is handled.
    /// </summary>
    public abstract class HscI2CHandler : IProtocolHandler
    {
        // --- Properties --- //

        /// <summary>
        /// Gets a value used to specify intended target of communication.
        /// </summary>
        public object TargetIdentifier { get { return null; } }

        // --- Methoods --- //

        /// <summary>
        /// Performs a read operation.
        /// </summary>
        public abstract byte[] Read(byte i2cAddress, byte[] writeData, int readLength);

        /// <summary>
        /// Performs a write operation.
        /// </summary>
        public abstract void Write(byte i2cAddress, byte[] writeData);

        /// <summary>
        /// Sets the bus speed.
        /// </summary>
        public abstract void SetSpeed(I2CSpeed speed);

        /// <summary>
        /// Gets the current I2C bus speed.
        /// </summary>
        /// <returns>Bus speed in Hertz.</returns>
        public abstract int GetSpeed();

        /// <summary>
        /// Pings the peripheral at the specified address.
        /// </summary>
        /// <param name="i2cAddress">Address of the target peripheral.</param>
        /// <returns>Returns a non-negative value on success; otherwise returns a negative value.</returns>
        public abstract int Ping(byte i2cAddress);
    }
}
