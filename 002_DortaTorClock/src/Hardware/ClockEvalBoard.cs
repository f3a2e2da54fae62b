/*
 * Represents one connected clock evaluation board, identified by the integer handle that the
 * native RaldarenClockEval library uses for every call. The constructor reads the instance name,
 * firmware version and serial number once and combines them into a unique ID. It then builds a
 * handler factory that holds a reference back to this board, so each SPI, I2C or GPIO handler it
 * creates calls the library with this board's handle. IsConnected and SerialNumber query the
 * library each time they are read. FlashStatusIndicator drives bit 0 of port A by hand. The nested
 * EvalBoardInfo reads the board's XML record for its pin mappers and accepted board IDs.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Xml.Linq;
using DortaTor.Hardware;
using DortaTor.Hardware.Peripheral;
using DortaTor.Hardware.Peripheral.Usb;
using DortaTor.Hardware.Protocols;
using DortaTor.Common.DataFields;
using DortaTor.Common;
using DortaTor.Clock.Hardware.Imports;

namespace DortaTor.Clock.Hardware
{
    public class ClockEvalBoard : IUsbHardware
    {
        private int _handle = 0;
        private string _instance;
        private string _uniqueID = "";
        private Version _fwVersion;
        private string _serialNumber = "";
        private UsbSpeed _speed = UsbSpeed.High;

        private EvalBoardInfo _hardwareInfo;
        private ClockEvalHandlerFactory _handlerFactory;

        public ClockEvalBoard(int handle, EvalBoardInfo hardwareInfo)
        {
            _handle = handle;
            _hardwareInfo = hardwareInfo;
            _instance = RaldarenClockEval.GetHardwareInstance(_handle);
            _fwVersion = RaldarenClockEval.GetFirmwareVersion(_handle);
            _serialNumber = RaldarenClockEval.GetSerialNumber(_handle);
            // Example: handle 3, instance "A" and serial "S1" give "3_A_S1", so the handle keeps
            // IDs distinct even when instance and serial repeat.
            _uniqueID = string.Format("{0}_{1}_{2}", _handle, _instance, _serialNumber);
            // Created last so the factory receives a board whose handle and identity fields are
            // already set.
            _handlerFactory = new ClockEvalHandlerFactory(this);
        }

        public int Handle
        {
            get { return _handle; }
        }

        public EvalBoardInfo HardwareInfo
        {
            get { return _hardwareInfo; }
        }

        public UsbSpeed Speed
        {
            get { return UsbSpeed.High; }
        }
        
        public bool IsConnected
        {
            // Not cached: every read asks the native library, so it reflects unplugging right
            // away.
            get { return RaldarenClockEval.IsConnected(_handle); }
        }

        public string Instance
        {
            get { return _instance; }
        }

        public IProtocolHandlerFactory HandlerFactory
        {
            get { return _handlerFactory; }
        }

        /// <summary>
        /// Explicit interface implementation returns the same object typed as IHardwareInfo, while
        /// the public property exposes the concrete EvalBoardInfo.
        /// </summary>
        IHardwareInfo IHardware.HardwareInfo
        {
            get { return _hardwareInfo; }
        }

        public string UniqueID
        {
            get
            {
                return _uniqueID;
            }
        }

        public string SerialNumber
        {
            get
            {
                // The cached serial is refreshed only while connected; after a disconnect the last
                // value read, at first the one from the constructor, is returned.
                if (RaldarenClockEval.IsConnected(_handle))
                {
                    _serialNumber = RaldarenClockEval.GetSerialNumber(_handle);
                }
                return _serialNumber;
            }
        }

        public void FlashStatusIndicator()
        {
            if (RaldarenClockEval.IsConnected(_handle))
            {
                // Automatic blinking is turned off first so it cannot fight the manual writes
                // below, and it is turned back on at the end; if the board is disconnected nothing
                // happens.
                RaldarenClockEval.SetLedBlink(_handle, false);
                SetStatusIndicatorState(1);
                // Five off/on cycles of 35 ms each half take about 350 ms, followed by 200 ms off
                // before automatic blinking resumes.
                for (int i = 0; i < 5; i++)
                {
                    SetStatusIndicatorState(0);
                    Thread.Sleep(35);
                    SetStatusIndicatorState(1);
                    Thread.Sleep(35);
                }
                SetStatusIndicatorState(0);
                Thread.Sleep(200);
                RaldarenClockEval.SetLedBlink(_handle, true);
            }
        }

        /// <summary>
        /// Read-modify-write of bit 0 of port A that keeps the other seven bits; any nonzero offOn
        /// sets the bit. Example: 0xF2 with offOn 1 becomes 0xF3, and 0xF3 with offOn 0 becomes
        /// 0xF2.
        /// </summary>
        private void SetStatusIndicatorState(uint offOn)
        {
            uint portValue;
            uint mask = 1;
            portValue = RaldarenClockEval.GetPortValue(_handle, RaldarenClockEval.FX2IOPort.PortA);
            if (offOn != 0)
            {
                portValue |= mask;
            }
            else
            {
                portValue &= ~mask;
            }
            // The cast to byte keeps only the low 8 bits, which is all an 8-bit port holds.
            RaldarenClockEval.SetPortValue(_handle, RaldarenClockEval.FX2IOPort.PortA, (byte)portValue);
        }

        public class EvalBoardInfo : UsbHardwareInfo
        {
            private XElement _pinMappersElement;
            private List<string> _boardIDs = new List<string>();
            public EvalBoardInfo(ClockEvalFamily family, XElement element)
                : base(family, element)
            {
                // Stored as-is, null when the element is absent; the GPIO handler builds its pin
                // mappers from this element.
                _pinMappersElement = element.Element("PinMappers");
                var BoardIDsElem = element.Element("BoardIDs");
                // When there is no BoardIDs element the list stays empty, which the family's
                // matching treats as accepting any board ID for the product ID.
                if (BoardIDsElem != null)
                {
                    foreach (var BoardIDElem in BoardIDsElem.Elements("BoardID"))
                    {
                        // Each BoardID element is expected to carry an ID attribute.
                        _boardIDs.Add(BoardIDElem.Attribute("ID").Value);
                    }
                }
            }

            public XElement PinMappersElement
            {
                get { return _pinMappersElement; }
            }

            public IEnumerable<string> BoardIDs
            {
                get{return _boardIDs;}
            }

            /// <summary>
            /// No external resource is provided for any requested type.
            /// </summary>
            public override Common.IExternalResource GetExternalResource(Type resourceType)
            {
                return null;
            }
        }
    }
}
