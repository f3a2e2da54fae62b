/*
 * Identifies one piece of hardware by a pair of IDs, a family ID and a hardware ID, which are
 * serialized as XML attributes. It can test whether a given hardware description carries the same
 * pair.
 */
using System;
using System.Xml.Serialization;

namespace DortaTor.Hardware
{
    [XmlRoot]
    public class HardwareReference
    {
        private string _familyID;
        private string _hardwareID;

        public HardwareReference()
            : this(string.Empty, string.Empty)
        {
        }

        public HardwareReference(string familyID, string hardwareID)
        {
            _familyID = familyID;
            _hardwareID = hardwareID;
        }

        [XmlAttribute]
        public string FamilyID
        {
            get { return _familyID; }
            set { _familyID = value; }
        }

        [XmlAttribute]
        public string HardwareID
        {
            get { return _hardwareID; }
            set { _hardwareID = value; }
        }

        /// <summary>
        /// Both IDs are compared with string Equals, so a match must be exact and case-sensitive. A
        /// null stored ID throws here.
        /// </summary>
        public bool IsMatch(IHardwareInfo hardwareInfo)
        {
            return (_familyID.Equals(hardwareInfo.Family.FamilyInfo.FamilyID) &&
                _hardwareID.Equals(hardwareInfo.HardwareID));
        }
    }
}
