/*
 * Holds the fixed description of a USB device type: its family, hardware ID, display name and
 * description, and its numeric vendor and product IDs. The values come either straight from a
 * subclass constructor or from the attributes of an XML element. Subclasses must also supply
 * external resources by type. Every field is set only during construction.
 */
using System;
using System.Xml.Linq;

using DortaTor.Common;
using DortaTor.Common.Xml;

namespace DortaTor.Hardware.Peripheral.Usb
{
	public abstract class UsbHardwareInfo : IHardwareInfo, IExternalResourceProvider
	{
		protected UsbHardwareInfo(IHardwareFamily family, string hardwareID, string name, string description, int vendorID, int productID)
		{
			m_family = family;
			m_hardwareID = hardwareID;
			m_name = name;
			m_description = description;
			m_vendorID = vendorID;
			m_productID = productID;
		}

		protected UsbHardwareInfo(IHardwareFamily family, XElement element)
		{
			m_family = family;
			m_hardwareID = XAttributeReader.ReadString(element, "HardwareID");
			m_name = XAttributeReader.ReadString(element, "Name", m_hardwareID);
			m_description = XAttributeReader.ReadString(element, "Description", "");
			// VendorID and ProductID attributes are parsed as hexadecimal, so "1A2B" becomes 6699;
			// text that is not hex makes Convert throw FormatException.
			m_vendorID = Convert.ToInt32(XAttributeReader.ReadString(element, "VendorID"), 16);
			m_productID = Convert.ToInt32(XAttributeReader.ReadString(element, "ProductID"), 16);
		}

		#region IHardwareInfo

		/// <summary>
		/// Subclasses decide which resource, if any, each requested type maps to.
		/// </summary>
		public abstract IExternalResource GetExternalResource(Type resourceType);

		public int VendorID
		{
			get { return m_vendorID; }
		}

		public int ProductID
		{
			get { return m_productID; }
		}

		#endregion

		#region IDisplayInfo

		public string Name
		{
			get { return m_name; }
		}

		public string Description
		{
			get { return m_description; }
		}

		public IHardwareFamily Family
		{
			get { return m_family; }
		}

		public string HardwareID
		{
			get { return m_hardwareID; }
		}

		#endregion

		#region Private Members

		private IHardwareFamily m_family;
		private string m_hardwareID;

		private string m_name;
		private string m_description;

		private int m_vendorID;
		private int m_productID;

		#endregion
	}
}
