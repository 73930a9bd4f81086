/*
 * Describes keyboards for the inventory in two separate ways. CollectInfo queries the WMI class
 * Win32_Keyboard and builds an XML document with one element per keyboard. SetSingleInfo fills
 * string fields from key/value pairs, and the read-only properties expose those fields. The two
 * paths share no state: CollectInfo never sets the fields, and SetSingleInfo never touches XML.
 */
using System;
using System.Management;
using System.Xml;

namespace InventoryDllTest
{
	public class InventoryInfo_Keyboard : InventoryInfo_Base
	{
		/// <summary>
		/// Every field starts as an empty string, so each property returns "" rather than null
		/// until SetSingleInfo assigns it.
		/// </summary>
		private String _strAvailability = "";
		private String _strDevID = "";
		private String _strLayout = "";
		private String _strName = "";
		private String _strNumFuncKey = "";
		private String _strStatus = "";

		public String Availability
		{
			get
			{
				return(this._strAvailability);
			}
		}

		public String DeviceID
		{
			get
			{
				return(this._strDevID);
			}
		}

		public String Layout
		{
			get
			{
				return(this._strLayout);
			}
		}

		public String Name
		{
			get
			{
				return(this._strName);
			}
		}

		public String NumberOfFunctionKeys
		{
			get
			{
				return(this._strNumFuncKey);
			}
		}

		public String Status
		{
			get
			{
				return(this._strStatus);
			}
		}


		public InventoryInfo_Keyboard ()
		{
		}

		~InventoryInfo_Keyboard ()
		{
		}

		public override void SetSingleInfo (String s, String val)
		{
			// Upper-casing makes the key match the enum names without regard to case, and s must
			// not be null. A key that matches no branch is ignored and leaves every field
			// unchanged.
			s = s.ToUpper();
			if (s == EInventoryItem_KEYBOARD.AVAILABILITY.ToString())
			{
				this._strAvailability = val;
			}
			if (s == EInventoryItem_KEYBOARD.DEVICEID.ToString())
			{
				this._strDevID = val;
			}
			if (s == EInventoryItem_KEYBOARD.LAYOUT.ToString())
			{
				this._strLayout = val;
			}
			if (s == EInventoryItem_KEYBOARD.NAME.ToString())
			{
				this._strName = val;
			}
			// Besides the enum name, this also accepts the upper-cased form of the
			// NumberOfFunctionKeys element name that CollectInfo writes.
			if ((s == EInventoryItem_KEYBOARD.NUMFUNCKEYS.ToString()) || 
				(s == "NUMBEROFFUNCTIONKEYS"))
			{
				this._strNumFuncKey = val;
			}
			if (s == EInventoryItem_KEYBOARD.STATUS.ToString())
			{
				this._strStatus = val;
			}
		}

        /// <summary>
        /// Returns null when WMI reports no keyboards. Otherwise the shape of the document depends
        /// on how many instances came back.
        /// </summary>
        public override XmlDocument CollectInfo()
        {
			// create Query
			ObjectQuery oQuery = new ObjectQuery("select * from Win32_Keyboard");
			ManagementObjectSearcher oSearcher = new ManagementObjectSearcher(_OMS, oQuery);
			XmlDocument xmldoc = null;
			XmlElement xmlroot = null;
			ManagementObjectCollection oReturnCollection = oSearcher.Get();
			if (oReturnCollection.Count > 0)
			{
				xmldoc = new XmlDocument();
				// An XmlDocument can hold only one root element, so several keyboards need a
				// wrapping ITEM root. A single keyboard's own ITEM element becomes the root
				// instead.
				if (oReturnCollection.Count > 1)
				{
					xmlroot = xmldoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
					xmldoc.AppendChild(xmlroot);
					XMLHelper.XmlSetAttribute(xmldoc, xmlroot, 
						"name", EInventoryItem_WMIClass.KEYBOARD.ToString());
				}
				int iCount=1;
				String sAdd = "";
				foreach (ManagementObject oReturn in oReturnCollection) 
				{
					XmlElement xmlMain = null;
					if (xmlroot != null)
					{
						xmlMain = xmldoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
						// Numbering applies only in the wrapped case. With two keyboards the
						// elements are named "KEYBOARD 1" and "KEYBOARD 2", while a lone keyboard
						// keeps sAdd empty and is named just "KEYBOARD".
						sAdd = " " + iCount.ToString();
					}
					else
					{
						xmlMain = xmldoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
					}
					XMLHelper.XmlSetAttribute(xmldoc, xmlMain, 
						"name", EInventoryItem_WMIClass.KEYBOARD.ToString() + sAdd);
					if (xmlroot != null)
					{
						xmlroot.AppendChild(xmlMain);					
					}
					else
					{
						xmldoc.AppendChild(xmlMain);
					}
					// Each property has its own try block, so a NullReferenceException while
					// reading one value skips only that node and the remaining properties are
					// still written.
					try
					{
						if (oReturn["Availability"] != null)
						{
							// create Availability node
							UInt16 iAvailability = (UInt16)oReturn["Availability"];
							// WMI gives Availability as a numeric code, and WMICodeTranslator
							// turns it into the text stored in the node.
							XMLHelper.XmlCreateChildTextNode(xmldoc, xmlMain, "Availability", 
								WMICodeTranslator.TranslateAvailability(iAvailability));
						}
					} 
					catch (NullReferenceException) { }
					try
					{
						if (oReturn["DeviceID"] != null)
						{
							XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlMain, 
								"DeviceID", oReturn["DeviceID"].ToString(),
								"name", "Device ID");
						}
					} 
					catch (NullReferenceException) { }
					try
					{
						if (oReturn["Layout"] != null)
						{
							XMLHelper.XmlCreateChildTextNode(xmldoc, xmlMain, 
								"Layout", oReturn["Layout"].ToString());
						}
					} 
					catch (NullReferenceException) { }
					try
					{
						if (oReturn["Name"] != null)
						{
							XMLHelper.XmlCreateChildTextNode(xmldoc, xmlMain, 
								"Name", oReturn["Name"].ToString());
						}
					} 
					catch (NullReferenceException) { }
					try
					{
						if (oReturn["NumberOfFunctionKeys"] != null)
						{
							XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlMain, 
								"NumberOfFunctionKeys", oReturn["NumberOfFunctionKeys"].ToString(),
								"name", "Number of function keys");
						}
					} 
					catch (NullReferenceException) { }
					try
					{
						if (oReturn["Status"] != null)
						{
							XMLHelper.XmlCreateChildTextNode(xmldoc, xmlMain, 
								"Status", oReturn["Status"].ToString());
						}
					} 
					catch (NullReferenceException) { }
					// The counter advances once per keyboard, whether or not any property node was
					// added for it.
					iCount++;
				}
			}
			return(xmldoc);
        }
	}
}
