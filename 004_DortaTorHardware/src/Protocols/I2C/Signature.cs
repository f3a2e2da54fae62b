/*
 * I2C bus speed values whose aliases share two underlying codes, plus an error code.
 */
namespace DortaTor.Hardware.Protocols.I2C
{
	public enum I2CSpeed
	{
		LOW_SPEED = 0,
		HIGH_SPEED = 1,
		STANDARD_SPEED = LOW_SPEED,
		Standard_100kbps = LOW_SPEED,
		Normal = LOW_SPEED,
		FastMode400kHz = HIGH_SPEED,
	}
	
	public enum ERRORS
	{
		ERROR_NO_HANDLE = -55,
	}
}
