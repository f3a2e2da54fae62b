/*
 * Exposes the board's five 8-bit ports, A to E, as GPIO ports whose reads and writes go straight
 * to the native library using the board's handle. Each port's Address holds the library's port
 * enum value, so every override casts it back to select the hardware port. The constructor adds
 * the ports, seeds their direction and data from the hardware, and then builds pin mappers over
 * those ports from the board's XML record.
 */
using System.Collections.Generic;
using System.Linq;
using DortaTor.Common;
using DortaTor.Hardware.Ports;
using DortaTor.Hardware.Protocols.Gpio;
using DortaTor.Clock.Hardware.Imports;
using System.Xml.Linq;

namespace DortaTor.Clock.Hardware
{
    internal class ClockEvalGpioHandler : GpioHandler
    {
        private ClockEvalBoard _evalBoard;

        internal ClockEvalGpioHandler(ClockEvalBoard evalBoard)
        {
            _evalBoard = evalBoard;

            // Address stores the enum's integer value so that the casts in Read, Write,
            // GetDirection and SetDirection select this same port.
            PortList.Add(new CompositePort("A", "Port A", 8, (int)RaldarenClockEval.FX2IOPort.PortA));
            PortList.Add(new CompositePort("B", "Port B", 8, (int)RaldarenClockEval.FX2IOPort.PortB));
            PortList.Add(new CompositePort("C", "Port C", 8, (int)RaldarenClockEval.FX2IOPort.PortC));
            PortList.Add(new CompositePort("D", "Port D", 8, (int)RaldarenClockEval.FX2IOPort.PortD));
            PortList.Add(new CompositePort("E", "Port E", 8, (int)RaldarenClockEval.FX2IOPort.PortE));

            // Must run after the ports are added so their initial state mirrors the hardware
            // rather than defaults.
            foreach (IPort port in PortList)
            {
                port.Direction = GetDirection(port);
                port.Data = Read(port);
            }

            //Prepare the Pin Mappers from the PinMappers element of the board's hardware info.
            XNamespace xNamespace = "DortaTor/Hardware/Protocols/Gpio/XGpioMapper.xsd";
            // Only namespace-qualified XGpioMapper elements are used, and each mapper is built
            // over the ports populated above, so this must come last.
            PinMapperList.AddRange(new List<IPinMapper>(from e in _evalBoard.HardwareInfo.PinMappersElement.Elements(xNamespace + "XGpioMapper")
                                                        select new XGpioMapper(e, Ports)));
        }

        public override BitVector Read(IPort port)
        {
            // The port's single byte is wrapped in a BitVector, matching the 8-bit width declared
            // for each port.
            return new BitVector(new byte[]{RaldarenClockEval.GetPortValue(_evalBoard.Handle,(RaldarenClockEval.FX2IOPort)port.Address)});
        }

        public override void Write(IPort port)
        {
            RaldarenClockEval.SetPortValue(_evalBoard.Handle, (RaldarenClockEval.FX2IOPort)port.Address, (byte)port.Data);
        }

        public override BitVector GetDirection(IPort port)
        {
            // The port configuration byte holds one direction bit per pin, and this mirrors Read
            // but for direction.
            return new BitVector(new byte[] { RaldarenClockEval.GetPortConfig(_evalBoard.Handle, (RaldarenClockEval.FX2IOPort) port.Address) });
        }

        public override void SetDirection(IPort port)
        {
            RaldarenClockEval.SetPortConfig(_evalBoard.Handle, (RaldarenClockEval.FX2IOPort)port.Address, (byte) port.Direction);
        }   
     }
}
