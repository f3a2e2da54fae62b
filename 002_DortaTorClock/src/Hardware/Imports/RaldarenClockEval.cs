/*
 * Wraps a native evaluation-board driver library through P/Invoke, turning its int status codes
 * and by-reference outputs into managed return values. Discovery comes first: FindHardware
 * (filtered by VID/PID pairs) or GetHardwareHandles returns int handles, and every other method
 * takes one of those handles. With a handle, callers can read board data, do SPI and I2C
 * transfers, read and write FX2 ports and configuration bytes, download firmware, or drive
 * chip-select lines. Several getters replace a failed call with a fallback value such as "", 0,
 * -1, Version 0.0 or null, and setters return nothing without inspecting the status.
 * DownloadFirmware is the one method that throws on failure. Buffers go to native code as a ref to
 * their first element, and strings come back through a 256-byte unmanaged buffer that is freed
 * after its text is copied.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

using DllHandle = System.Int32;

using DortaTor.Hardware;
using DortaTor.Hardware.Peripheral.Usb;

namespace DortaTor.Clock.Hardware.Imports
{
    public static class RaldarenClockEval
    {
        #region Constants
        /// <summary>
        /// Every DllImport below binds to this library name, which the runtime resolves through the
        /// normal DLL search when the first extern is called.
        /// </summary>
        private const string _DLL_NAME = "adiclockeval.dll";
        #endregion

        #region Using RALDAREN Clock Driver
        /// <summary>
        /// vids and pids reach native code as refs to their first elements, with length giving how
        /// many pairs to read; FindHardware treats the result as the number of matching devices.
        /// </summary>
        [DllImport(_DLL_NAME, EntryPoint = "FindHardware")]
        static extern int _FindHardware(ref int vids, ref int pids, int length);

        [DllImport(_DLL_NAME, EntryPoint = "GetHardwareCount")]
        static extern int _GetHardwareCount();

        /// <summary>
        /// No length is passed, so the array must already be sized from the count just returned by
        /// _FindHardware or _GetHardwareCount.
        /// </summary>
        [DllImport(_DLL_NAME, EntryPoint = "GetHardwareHandles")]
        static extern void _GetHardwareHandles(ref int handles);

        [DllImport(_DLL_NAME, EntryPoint = "GetHardwareInstance")]
        static extern int _GetHardwareInstance(int handle, IntPtr instance);

        [DllImport(_DLL_NAME, EntryPoint = "GetVendorID")]
        public static extern int GetVendorID(int handle);

        [DllImport(_DLL_NAME, EntryPoint = "GetProductID")]
        public static extern int GetProductID(int handle);

        [DllImport(_DLL_NAME, EntryPoint = "GetFirmwareVersion")]
        static extern int _GetFirmwareVersion(int handle, ref int major, ref int minor);

        [DllImport(_DLL_NAME, EntryPoint = "GetUsbSpeed")]
        static extern int _GetUsbSpeed(int handle);

        [DllImport(_DLL_NAME, EntryPoint = "IsConnected")]
        static extern int _IsConnected(int handle);

        [DllImport(_DLL_NAME, EntryPoint = "GetLedBlink")]
        static extern int _GetLedBlink(int handle);

        [DllImport(_DLL_NAME, EntryPoint = "SetLedBlink")]
        static extern int _SetLedBlink(int handle, int value);

        [DllImport(_DLL_NAME, EntryPoint = "Reset")]
        static extern int _Reset(int handle);

        [DllImport(_DLL_NAME, EntryPoint = "SpiRead")]
        static extern int _SpiRead(int handle, ref byte writeData, int writeLength, ref byte readData, int readLength, int fourWire);

        [DllImport(_DLL_NAME, EntryPoint = "SpiWrite")]
        static extern int _SpiWrite(int handle, ref byte writeData, int writeLength);

        [DllImport(_DLL_NAME, EntryPoint = "I2CRead")]
        static extern int _I2CRead(int handle, byte i2cAddress, ref byte writeData, ref byte readData, int readLength);

        [DllImport(_DLL_NAME, EntryPoint = "I2CWrite")]
        static extern int _I2CWrite(int handle, byte i2cAddress, ref byte writeData, int writeLength);

        [DllImport(_DLL_NAME, EntryPoint = "I2CSetSpeed")]
        static extern int _I2CSetSpeed(int handle, int speed);

        [DllImport(_DLL_NAME, EntryPoint = "I2CGetSpeed")]
        static extern int _I2CGetSpeed(int handle, ref byte speedData);

        [DllImport(_DLL_NAME, EntryPoint = "I2CPing")]
        static extern int _I2CPing(int handle, byte I2CAddress, ref byte pingData);

        [DllImport(_DLL_NAME, EntryPoint = "I2CPing_0")]
        static extern int _I2CPing_0(int handle, byte I2CAddress);

        [DllImport(_DLL_NAME, EntryPoint = "GetPortConfig")]
        static extern int _GetPortConfig(int handle, int port, ref byte config);

        [DllImport(_DLL_NAME, EntryPoint = "SetPortConfig")]
        static extern int _SetPortConfig(int handle, int port, byte config);

        [DllImport(_DLL_NAME, EntryPoint = "GetPortValue")]
        static extern int _GetPortValue(int handle, int port, ref byte value);

        [DllImport(_DLL_NAME, EntryPoint = "SetPortValue")]
        static extern int _SetPortValue(int handle, int port, byte value);

        [DllImport(_DLL_NAME, EntryPoint = "GetEvbdInfo")]
        static extern int _GetEvbdInfo(int handle, ref byte boardInfo, ref int length);

        [DllImport(_DLL_NAME, EntryPoint = "SetHostID")]
        static extern int _SetHostID(int handle, int HostID);

        [DllImport(_DLL_NAME, EntryPoint = "GetHostID")]
        static extern int _GetHostID(int handle, ref int HostID);

        [DllImport(_DLL_NAME, EntryPoint = "GetSPIConfig")]
        static extern int _GetSPIConfig(int handle, ref byte value);

        [DllImport(_DLL_NAME, EntryPoint = "SetSPIConfig")]
        static extern int _SetSPIConfig(int handle, byte value);

        [DllImport(_DLL_NAME, EntryPoint = "SetClkConfig")]
        static extern int _SetClkConfig(int handle, byte value);

        [DllImport(_DLL_NAME, EntryPoint = "GetClkConfig")]
        static extern int _GetClkConfig(int handle, ref byte value);

        /// <summary>
        /// The native int result is marshalled straight into _RET_ERROR, so a code with no listed
        /// member becomes an unnamed enum value and falls into DownloadFirmware's default branch.
        /// </summary>
        [DllImport(_DLL_NAME, EntryPoint = "DownloadFirmware")]
        static extern _RET_ERROR _DownloadFirmware(int handle, string filePath);

        [DllImport(_DLL_NAME, EntryPoint = "SetAutoCSB")]
        static extern int _SetAutoCSB(int handle, byte value);

        [DllImport(_DLL_NAME, EntryPoint = "SetCSBMask")]
        static extern int _SetCSBMask(int handle, byte value);

        [DllImport(_DLL_NAME, EntryPoint = "GetSerialNumber")]
        static extern int _GetSerialNumber(int handle, IntPtr SerialNumber);
        #endregion

        #region HW Eval; FPGA
        public enum FX2CtlRdy
        {
            Ctl = 0x10,
            Rdy = 0x11
        }
        /// <summary>
        /// Each value is cast to int and passed as the port index to the Get/SetPortConfig and
        /// Get/SetPortValue calls.
        /// </summary>
        public enum FX2IOPort
        {
            PortA = 0x0,
            PortB = 0x1,
            PortC = 0x2,
            PortD = 0x3,
            PortE = 0x4
        }
        /// <summary>
        /// Codes are grouped by origin: 1000s from the PC driver DLL, 2000s from host software,
        /// 3000s from the board. Only 0 means success, and only DownloadFirmware reads these codes.
        /// </summary>
        enum _RET_ERROR
        {
            SUCCESS = 0,

            //PC DLL Driver Specific Errors
            ERR_NO_DEVICES_FOUND = 1001,       // no devices detected
            ERR_CONNECTION_ERROR = 1002,       // problems reading data
            ERR_GET_STRING_DESC_FAILED = 1003, // error getting string descriptor
            ERR_INVALID_PATH = 1004,
            ERR_PATH_NOT_MATCHING = 1005,

            //Host PC software errors
            ERR_NO_MATCHING_DEVICE = 2001,
            //EVB Hardware errors
            ERR_NO_DEVICE_CONNECTED_TO_DRIVER = 3001,
            ERR_FIRMWARE_FILE_NOT_FOUND = 3002,
            ERR_FIRMWARE_FILE_CORRUPTED = 3003,
            ERR_FIRMWARE_DL_FAILED = 3004,      // error downloading FW
            ERR_XFER_INCOMPLETE = 3005,
            ERR_UNEXPECTED_ENDPOINT_ERROR = 3006,
            ERR_RESET_FAILED = 3007,
            ERR_INVALID_EP_ADDRESS = 3008,
            ERR_BULK_TRANSFER = 3009,
            NO_FIRMWARE_PRESENT = 3010,
            ERR_VENDOR_REQ = 3011
        };

        /// <summary>
        /// Returns handles for attached devices that match any supplied VID/PID pair, or an empty
        /// array when the count is zero or less.
        /// </summary>
        public static int[] FindHardware(int[] vids, int[] pids)
        {
            // This reassigns only the local vids and pids to new arrays, so the caller's arrays
            // stay unchanged.
            _removeDuplicates(ref vids, ref pids);

            // Empty input leaves vids empty, so vids[0] throws IndexOutOfRangeException before any
            // native call is made.
            var found = _FindHardware(ref vids[0], ref pids[0], pids.Length);
            if (found > 0)
            {
                var handles = new int[found];
                // The ref to handles[0] hands native code the start of the array, which it fills
                // with the found handles.
                _GetHardwareHandles(ref handles[0]);
                return handles;
            }
            else
            {
                return new int[0];
            }
        }

        /// <summary>
        /// Keeps the first occurrence of each PID together with the VID at the same index, and
        /// drops later entries whose PID repeats even if their VID differs. For example, vids
        /// {1,2,3} and pids {10,10,20} become {1,3} and {10,20}. The loop runs over pids.Length, so
        /// vids must be at least as long.
        /// </summary>
        private static void _removeDuplicates(ref int[] vids, ref int[] pids)
        {
            var newVids = new List<int>();
            var newPids = new List<int>();

            for (int i = 0; i < pids.Length; i++)
            {
                if (!newPids.Contains(pids[i]))
                {
                    newVids.Add(vids[i]);
                    newPids.Add(pids[i]);
                }
            }

            vids = newVids.ToArray();
            pids = newPids.ToArray();
        }

        /// <summary>
        /// Sizes the handle array from _GetHardwareCount with no VID/PID filter; a count of zero or
        /// less yields an empty array.
        /// </summary>
        public static int[] GetHardwareHandles()
        {
            var count = _GetHardwareCount();
            if (count > 0)
            {
                var handles = new int[count];
                _GetHardwareHandles(ref handles[0]);
                return handles;
            }
            else
            {
                return new int[0];
            }
        }

        /// <summary>
        /// Native code writes an ANSI string into a 256-byte unmanaged buffer. The text is copied
        /// to a managed string before the buffer is freed, and a nonzero status returns "".
        /// </summary>
        public static string GetHardwareInstance(DllHandle handle)
        {
            IntPtr ptr;
            var ret = 0;
            var instance = "";

            ptr = Marshal.AllocHGlobal(256);
            ret = _GetHardwareInstance(handle, ptr);

            instance = Marshal.PtrToStringAnsi(ptr);
            Marshal.FreeHGlobal(ptr);

            return ret == 0 ? instance : "";
        }

        /// <summary>
        /// A nonzero status gives Version 0.0, the same value a board reporting 0.0 would produce.
        /// </summary>
        public static Version GetFirmwareVersion(DllHandle handle)
        {
            var major = 0;
            var minor = 0;
            var ret = _GetFirmwareVersion(handle, ref major, ref minor);

            return ret == 0 ? new Version(major, minor) : new Version(0, 0);
        }

        public static UsbSpeed GetUsbSpeed(DllHandle handle)
        {
            var speed = _GetUsbSpeed(handle);

            // Negative results map to UsbSpeed.Original; non-negative values are cast without
            // checking that they name a defined member.
            return speed >= 0 ? (UsbSpeed)speed : UsbSpeed.Original;
        }

        public static bool IsConnected(DllHandle handle)
        {
            var ret = _IsConnected(handle);

            // Only a result of exactly 1 counts as connected; 0, negative and any other values
            // give false.
            if (ret == 1)
                return true;
            else
                return false;
        }

        public static bool GetLedBlink(DllHandle handle)
        {
            var ret = _GetLedBlink(handle);

            // Negative results give false; otherwise the method returns true only for 1.
            return ret >= 0 ? ret == 1 : false;
        }

        public static void SetLedBlink(DllHandle handle, bool value)
        {
            var ret = _SetLedBlink(handle, value ? 1 : 0);
        }

        public static void Reset(DllHandle handle)
        {
            var ret = _Reset(handle);
        }

        /// <summary>
        /// readData is sized to readLength, filled by native code through the ref to its first
        /// element, and returned whatever the status. An empty writeData or a readLength of 0 makes
        /// the [0] index throw. fourWire is sent as 1 or 0.
        /// </summary>
        public static byte[] SpiRead(DllHandle handle, byte[] writeData, int readLength, bool fourWire)
        {
            byte[] readData = new byte[readLength];

            var ret = _SpiRead(handle, ref writeData[0], writeData.Length, ref readData[0], readLength, fourWire ? 1 : 0);

            return readData;
        }

        public static void SpiWrite(DllHandle handle, byte[] writeData)
        {
            var ret = _SpiWrite(handle, ref writeData[0], writeData.Length);
        }

        /// <summary>
        /// Uses the same buffer pattern as SpiRead: writeData's length is not passed, readLength
        /// bytes come back, and both arrays need at least one element.
        /// </summary>
        public static byte[] I2CRead(DllHandle handle, byte i2cAddress, byte[] writeData, int readLength)
        {

            byte[] readData = new byte[readLength];

            var ret = _I2CRead(handle, i2cAddress, ref writeData[0], ref readData[0], readLength);

            return readData;
        }

        public static void I2CWrite(DllHandle handle, byte i2cAddress, byte[] writeData)
        {

            var ret = _I2CWrite(handle, i2cAddress, ref writeData[0], writeData.Length);
        }

        public static void I2CSetSpeed(DllHandle handle, int speed)
        {

            var ret = _I2CSetSpeed(handle, speed);
        }

        /// <summary>
        /// A one-byte buffer receives the speed reading and is returned as an array whatever the
        /// status.
        /// </summary>
        public static byte[] I2CGetSpeed(DllHandle handle)
        {

            byte[] speedData = new byte[1];

            var ret = _I2CGetSpeed(handle, ref speedData[0]);

            return speedData;
        }

        /// <summary>
        /// pingData is a one-byte buffer the native ping writes into, and it is returned whatever
        /// the status.
        /// </summary>
        public static byte[] I2CPing(DllHandle handle, byte i2cAddress)
        {

            byte[] pingData = new byte[1];
            _I2CPing(handle, i2cAddress, ref pingData[0]);
            var ret = _I2CPing(handle, i2cAddress, ref pingData[0]);

            return pingData;
        }

        /// <summary>
        /// Returns the native result unchanged instead of a buffer.
        /// </summary>
        public static int I2CPing_0(DllHandle handle, byte i2cAddress)
        {
            return _I2CPing_0(handle, i2cAddress);
        }

        public static byte GetPortConfig(DllHandle handle, FX2IOPort port)
        {

            byte config = 0x00;
            var ret = _GetPortConfig(handle, (int)port, ref config);

            // A nonzero status gives 0, the same value a port configured as all zeros returns.
            return ret == 0 ? config : (byte)0x00;
        }

        public static void SetPortConfig(DllHandle handle, FX2IOPort port, byte config)
        {

            var ret = _SetPortConfig(handle, (int)port, config);
        }

        public static byte GetPortValue(DllHandle handle, FX2IOPort port)
        {

            byte value = 0x00;
            var ret = _GetPortValue(handle, (int)port, ref value);

            return ret == 0 ? value : (byte)0x00;
        }

        public static void SetPortValue(DllHandle handle, FX2IOPort port, byte value)
        {

            var ret = _SetPortValue(handle, (int)port, value);
        }

        /// <summary>
        /// The buffer is fixed at 22 bytes and its capacity goes to native code by ref as length; a
        /// nonzero status gives null.
        /// </summary>
        public static byte[] GetEvbdInfo(DllHandle handle)
        {
            var boardInfo = new byte[22];
            var length = boardInfo.Length;

            var ret = _GetEvbdInfo(handle, ref boardInfo[0], ref length);

            return ret == 0 ? boardInfo : null;
        }

        /// <summary>
        /// Only for this VID/PID pair, bytes 10 down to 3 of the board info become uppercase
        /// two-digit hex, highest index first. For example, bytes 3..10 holding 0x01..0x08 give
        /// "0807060504030201". Other devices or a failed info read give "".
        /// </summary>
        public static string GetBoardID(DllHandle handle)
        {
            if (GetVendorID(handle) == 0x0456 && GetProductID(handle) == 0xEE25)
            {
                var boardInfo = GetEvbdInfo(handle);

                if (boardInfo != null)
                    return String.Format("{0}{1}{2}{3}{4}{5}{6}{7}",
                        boardInfo[10].ToString("X2"),
                        boardInfo[9].ToString("X2"),
                        boardInfo[8].ToString("X2"),
                        boardInfo[7].ToString("X2"),
                        boardInfo[6].ToString("X2"),
                        boardInfo[5].ToString("X2"),
                        boardInfo[4].ToString("X2"),
                        boardInfo[3].ToString("X2")
                        );
            }

            return "";
        }

        public static void SetHostID(DllHandle handle, int HostID)
        {
            var ret = _SetHostID(handle, HostID);
        }

        public static int GetHostID(DllHandle handle)
        {
            // -1 is both the starting value and the failure result.
            var HostID = -1;
            var ret = _GetHostID(handle, ref HostID);

            return ret == 0 ? HostID : -1;
        }

        /// <summary>
        /// value starts at 0 and is returned whatever the status.
        /// </summary>
        public static byte GetSPIConfig(DllHandle handle)
        {
            byte value = 0x00;
            var ret = _GetSPIConfig(handle, ref value);

            return value;
        }

        public static void SetSPIConfig(DllHandle handle, byte value)
        {
            var ret = _SetSPIConfig(handle, value);
        }

        public static void SetClkConfig(DllHandle handle, byte value)
        {
            var ret = _SetClkConfig(handle, value);
        }

        public static byte GetClkConfig(DllHandle handle)
        {
            byte value = 0x00;
            var ret = _GetClkConfig(handle, ref value);

            return value;
        }
        #endregion

        #region FireWare
        /// <summary>
        /// Success returns silently, and every other code ends in an exception, including the 1000s
        /// and 2000s driver codes, so callers need to catch around this call.
        /// </summary>
        public static void DownloadFirmware(DllHandle handle, string filePath)
        {
            var ret = _DownloadFirmware(handle, filePath);

            if (ret != _RET_ERROR.SUCCESS)
                switch (ret)
                {
                    case _RET_ERROR.ERR_FIRMWARE_FILE_CORRUPTED:
                        throw new ApplicationException("Firmware file corrupted.");
                    case _RET_ERROR.ERR_FIRMWARE_FILE_NOT_FOUND:
                        throw new System.IO.FileNotFoundException("Firmware file not found.", filePath);
                    default:
                        throw new ApplicationException("Firmware download failed.");
                }
        }
        #endregion

        #region EXT SPI Addon Board
        /// <summary>
        /// The flag is sent to the board as byte 1 or 0.
        /// </summary>
        public static void SetAutoCSB(DllHandle handle, bool value)
        {
            byte cmd = 0;

            if (value)
                cmd = 1;
            else
                cmd = 0;

            var ret = _SetAutoCSB(handle, cmd);
        }

        public static void SetCSBMask(DllHandle handle, byte value)
        {
            //--now set the external CS signals by using the Cs mask
            var ret = _SetCSBMask(handle, value);
        }

        /// <summary>
        /// Uses the same 256-byte buffer as GetHardwareInstance, but the native status is not
        /// checked, so the buffer's text is returned after the call either way.
        /// </summary>
        public static string GetSerialNumber(DllHandle handle)
        {
            IntPtr ptr;
            string serial;

            ptr = Marshal.AllocHGlobal(256);
            _GetSerialNumber(handle, ptr);

            serial = Marshal.PtrToStringAnsi(ptr);
            Marshal.FreeHGlobal(ptr);

            return serial;
        }
        #endregion
    }
}
