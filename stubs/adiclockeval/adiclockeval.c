/*
 * Stand-in for the evaluation board driver library adiclockeval.dll.
 * It simulates one clock evaluation board attached over USB: a fixed handle, its IDs, instance,
 * serial number and firmware version, five 8-bit GPIO ports (value and direction), and the
 * clock chip behind it as a 32 KiB register array reached by SPI and I2C reads and writes.
 * Only the functions that DortaTor.Clock (RaldarenClockEval.cs) calls are exported.
 * Built with gcc into an ELF file named adiclockeval.dll, which .NET loads on Linux.
 */
#include <stdint.h>
#include <string.h>

#define HANDLE      1
#define VENDOR_ID   0x0456
#define PRODUCT_ID  0xEE25
#define I2C_DEVICE  0x48          /* 7-bit address the simulated chip answers on */
#define REG_COUNT   0x8000
#define EXPORT __attribute__((visibility("default")))

static uint8_t regs[REG_COUNT] = {
    /* A nonzero identification byte pair (the board's vendor ID), so a search of the first
     * registers finds data other than 0x00 and 0xFF. */
    [0x000C] = VENDOR_ID & 0xFF, [0x000D] = VENDOR_ID >> 8,
};
static uint8_t port_value[5], port_config[5];
static int led_blink = 1, i2c_speed = 1;

static int valid(int h) { return h == HANDLE; }

EXPORT int FindHardware(const int *vids, const int *pids, int n)
{
    for (int i = 0; i < n; i++)
        if (vids[i] == VENDOR_ID && pids[i] == PRODUCT_ID)
            return 1;
    return 0;
}

EXPORT void GetHardwareHandles(int *handles) { handles[0] = HANDLE; }
EXPORT int GetVendorID(int h) { return valid(h) ? VENDOR_ID : 0; }
EXPORT int GetProductID(int h) { return valid(h) ? PRODUCT_ID : 0; }
EXPORT int IsConnected(int h) { return valid(h) ? 1 : 0; }

EXPORT int GetEvbdInfo(int h, uint8_t *buf, int *len)
{
    if (!valid(h) || *len < 11)
        return 1;
    memset(buf, 0, *len);
    return 0;
}

EXPORT int GetHardwareInstance(int h, char *buf)
{
    strcpy(buf, valid(h) ? "SIM0" : "");
    return valid(h) ? 0 : 1;
}

EXPORT int GetSerialNumber(int h, char *buf)
{
    strcpy(buf, valid(h) ? "SIM00001" : "");
    return valid(h) ? 0 : 1;
}

EXPORT int GetFirmwareVersion(int h, int *major, int *minor)
{
    if (!valid(h))
        return 1;
    *major = 1;
    *minor = 0;
    return 0;
}

EXPORT int SetLedBlink(int h, int on) { led_blink = on; return valid(h) ? 0 : 1; }

static int port_ok(int h, int port) { return valid(h) && port >= 0 && port < 5; }

EXPORT int GetPortValue(int h, int port, uint8_t *v)
{
    if (!port_ok(h, port)) return 1;
    *v = port_value[port];
    return 0;
}
EXPORT int SetPortValue(int h, int port, uint8_t v)
{
    if (!port_ok(h, port)) return 1;
    port_value[port] = v;
    return 0;
}
EXPORT int GetPortConfig(int h, int port, uint8_t *c)
{
    if (!port_ok(h, port)) return 1;
    *c = port_config[port];
    return 0;
}
EXPORT int SetPortConfig(int h, int port, uint8_t c)
{
    if (!port_ok(h, port)) return 1;
    port_config[port] = c;
    return 0;
}

/*
 * SPI, MSB first. The buffer holds the frame last byte first: buf[n-1] is the instruction's high
 * byte (bit 7 = read). A 16-bit instruction carries the address in bits 14..0 (bits 14..13 are the
 * length bits W1:W0, 0 for one byte), an 8-bit one in bits 6..0. Data bytes go to ascending
 * addresses.
 */
static int spi_address(const uint8_t *frame, int instr_len)
{
    return instr_len == 2 ? ((frame[1] & 0x7F) << 8 | frame[0]) : (frame[0] & 0x7F);
}

EXPORT int SpiWrite(int h, const uint8_t *buf, int len)
{
    if (!valid(h) || len < 2) return 1;
    int instr_len = len >= 3 ? 2 : 1;
    int addr = spi_address(buf + len - instr_len, instr_len);
    for (int i = len - instr_len - 1; i >= 0; i--)
        regs[addr++ % REG_COUNT] = buf[i];
    return 0;
}

EXPORT int SpiRead(int h, const uint8_t *wbuf, int wlen, uint8_t *rbuf, int rlen, int fourWire)
{
    if (!valid(h) || wlen < 1) return 1;
    int instr_len = wlen >= 2 ? 2 : 1;   /* both wires alike: fourWire only picks the data line */
    int addr = spi_address(wbuf + wlen - instr_len, instr_len);
    for (int i = rlen - 1; i >= 0; i--)
        rbuf[i] = regs[addr++ % REG_COUNT];
    return 0;
}

/* I2C: the frame is {address high, address low, data...}; a read sends the two address bytes. */
EXPORT int I2CWrite(int h, uint8_t dev, const uint8_t *buf, int len)
{
    if (!valid(h) || dev != I2C_DEVICE || len < 2) return 1;
    int addr = (buf[0] << 8 | buf[1]) % REG_COUNT;
    for (int i = 2; i < len; i++)
        regs[addr++ % REG_COUNT] = buf[i];
    return 0;
}

EXPORT int I2CRead(int h, uint8_t dev, const uint8_t *wbuf, uint8_t *rbuf, int rlen)
{
    if (!valid(h) || dev != I2C_DEVICE) return 1;
    int addr = (wbuf[0] << 8 | wbuf[1]) % REG_COUNT;
    for (int i = 0; i < rlen; i++)
        rbuf[i] = regs[addr++ % REG_COUNT];
    return 0;
}

EXPORT int I2CPing(int h, uint8_t dev, uint8_t *result)
{
    *result = valid(h) && dev == I2C_DEVICE;
    return valid(h) ? 0 : 1;
}

EXPORT int I2CSetSpeed(int h, int speed) { i2c_speed = speed; return valid(h) ? 0 : 1; }

EXPORT int I2CGetSpeed(int h, uint8_t *s)
{
    *s = (uint8_t)i2c_speed;
    return valid(h) ? 0 : 1;
}
