using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using DortaTor.Hardware;
using DortaTor.Hardware.Peripheral;
using DortaTor.Hardware.Peripheral.Usb;
using DortaTor.Clock.Hardware.Imports;

namespace DortaTor.Clock.Hardware
{
    /// <summary>
    /// Family of USB clock evaluation boards; the known boards come from the embedded
    /// ClockEvalFamily.xml resource rather than from the elem argument.
    /// </summary>
    public class ClockEvalFamily : PeripheralFamily
    {
        private int[] _vids;
        private int[] _pids;

        public ClockEvalFamily(XElement elem)
            : base(new PeripheralFamilyInfo("CLOCK_EVB", "Clock Evaluation Boards", string.Empty))
        {
            Type type = this.GetType();
            var assembly = System.Reflection.Assembly.GetAssembly(type);
            // The resource is looked up by name in the namespace of this type, so it must stay
            // embedded next to it.
            var xReader = XmlReader.Create(assembly.GetManifestResourceStream(type, "ClockEvalFamily.xml"));
            var xDoc = XElement.Load(xReader);
            if (xDoc != null)
            {
                var infoListElem = xDoc.Element("HardwareInfoList");
                // Each record must derive from UsbHardwareInfo, because the vendor and product ID
                // lists below cast it without a check.
                HardwareInfoList.AddRange(infoListElem.Elements("EvalBoardInfo").Select<XElement, IHardwareInfo>((e) => 
                    {
                        return new ClockEvalBoard.EvalBoardInfo(this, e);
                    }));
            }
            // The ID arrays are built once here; boards added to the list later are not searched
            // for by FindHardware.
            _vids = AllHardwareInfo.Select((info) => { return (info as UsbHardwareInfo).VendorID; }).ToArray();
            _pids = AllHardwareInfo.Select((info) => { return (info as UsbHardwareInfo).ProductID; }).ToArray();
        }

        protected override void Refresh()
        {
            //Get the connected Clock Eval boards from the eval board library.  The "handle" tells us that it is a connected hardware, and 
            //gives us access to hardware specific packaged code like Read Port, Write Port etc.
            int[] handles = RaldarenClockEval.FindHardware(_vids, _pids);
            // The connected list is rebuilt from scratch on every refresh, so a board that is
            // still attached gets a new ClockEvalBoard object.
            ConnectedList.Clear();
            foreach (var handle in handles)
            {
                int pid = RaldarenClockEval.GetProductID(handle);
                string boardID = RaldarenClockEval.GetBoardID(handle);
                //Get a list of the HardwareInfo records from the AllHardwareInfo list (that list was built by finding the ClockEvalFamily.xml resource file in the Assembly
                //and deserializing the contents.
                ClockEvalBoard.EvalBoardInfo boardInfo = AllHardwareInfo.Where((info) =>
                                                        {
                                                            // A record matches when its product ID agrees and it
                                                            // either lists this board ID or lists no board IDs
                                                            // at all. The first match in XML order wins, so
                                                            // catch-all records should come after specific ones.
                                                            return ((info as ClockEvalBoard.EvalBoardInfo).ProductID.Equals(pid) && (info as ClockEvalBoard.EvalBoardInfo).BoardIDs.Contains(boardID)) ||
                                                                   ((info as ClockEvalBoard.EvalBoardInfo).ProductID.Equals(pid) && (info as ClockEvalBoard.EvalBoardInfo).BoardIDs.Count() == 0);
                                                        }).
                                                        Select((info) => { return info as ClockEvalBoard.EvalBoardInfo; }).
                                                        FirstOrDefault();
                // Boards with no matching record are left out of the connected list.
                if (boardInfo != null)
                {
                    ClockEvalBoard evalBoard = new ClockEvalBoard(handle, boardInfo);
                    ConnectedList.Add(evalBoard);
                }
            }
        }
    }
}
