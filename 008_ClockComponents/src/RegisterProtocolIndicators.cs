/*
 * Enumerates three indicator values: Spi, I2C and UNKNOWN.
 */
namespace Clock.Components
{
    public enum RegisterProtocolIndicators
    {
        Spi,
        I2C,
        UNKNOWN
    }
}
