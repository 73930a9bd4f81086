/*
 * Describes physical memory modules for the inventory. CollectInfo queries the WMI class
 * Win32_PhysicalMemory and builds an XML document with one element per module. Along the way it
 * converts capacity from bytes to megabytes and turns numeric form-factor and memory-type codes
 * into text. SetSingleInfo separately fills string fields from key/value pairs, and the read-only
 * properties expose them. The two paths share no state, but several aliases that SetSingleInfo
 * accepts are the upper-cased element names CollectInfo writes.
 */
using System;
using System.Management;
using System.Xml;

namespace InventoryDllTest
{
	public class InventoryInfo_Memory : InventoryInfo_Base
	{
		/// <summary>
		/// Every field starts as an empty string, so each property returns "" rather than null
		/// until SetSingleInfo assigns it.
		/// </summary>
		private String _strLabel = "";
		private String _strCap = "";
		private String _strForm = "";
		private String _strHotSwap = "";
		private String _strMan = "";
		private String _strType = "";
		private String _strModel = "";
		private String _strName = "";
		private String _strSerial = "";
		private String _strSpeed = "";

		public String Label
		{
			get
			{
				return(this._strLabel);
			}
		}

		public String Capacity
		{
			get
			{
				return(this._strCap);
			}
		}

		public String FormFactor
		{
			get
			{
				return(this._strForm);
			}
		}

		public String HotSwapable
		{
			get
			{
				return(this._strHotSwap);
			}
		}

		public String Manufacturer
		{
			get
			{
				return(this._strMan);
			}
		}

		public String MemoryType
		{
			get
			{
				return(this._strType);
			}
		}

		public String Model
		{
			get
			{
				return(this._strModel);
			}
		}

		public String Name
		{
			get
			{
				return(this._strName);
			}
		}

		public String Serial
		{
			get
			{
				return(this._strSerial);
			}
		}

		public String Speed
		{
			get
			{
				return(this._strSpeed);
			}
		}


		public InventoryInfo_Memory ()
		{
		}

		~InventoryInfo_Memory ()
		{
		}

		public override void SetSingleInfo (String s, String val)
		{
			// Upper-casing makes keys match without regard to case, and s must not be null.
			// Unknown keys are ignored.
			s = s.ToUpper();
			// SIZE is accepted because CollectInfo writes capacity under a Size element, not a
			// Capacity element.
			if ((s == EInventoryItem_MEMORY.CAPACITY.ToString()) || (s == "SIZE"))
			{
				this._strCap = val;
			}
			if (s == EInventoryItem_MEMORY.FORMFACTOR.ToString())
			{
				this._strForm = val;
			}
			if (s == EInventoryItem_MEMORY.HOTSWAPABLE.ToString())
			{
				this._strHotSwap = val;
			}
			// BANKLABEL is the upper-cased name of the BankLabel element that CollectInfo writes.
			if ((s == EInventoryItem_MEMORY.LABEL.ToString()) || (s == "BANKLABEL"))
			{
				this._strLabel = val;
			}
			if (s == EInventoryItem_MEMORY.MANUFACTURER.ToString())
			{
				this._strMan = val;
			}
			if (s == EInventoryItem_MEMORY.MODEL.ToString())
			{
				this._strModel = val;
			}
			if (s == EInventoryItem_MEMORY.NAME.ToString())
			{
				this._strName = val;
			}
			if (s == EInventoryItem_MEMORY.SERIAL.ToString())
			{
				this._strSerial = val;
			}
			if (s == EInventoryItem_MEMORY.SPEED.ToString())
			{
				this._strSpeed = val;
			}
			// MEMORYTYPE matches the MemoryType element name, so either key sets the type.
			if ((s == EInventoryItem_MEMORY.TYPE.ToString()) || (s == "MEMORYTYPE"))
			{
				this._strType = val;
			}
		}

        /// <summary>
        /// Returns null when WMI reports no memory modules. Otherwise the shape of the document
        /// depends on how many instances came back.
        /// </summary>
        public override XmlDocument CollectInfo()
        {
			// create Query
			ObjectQuery oQuery = new ObjectQuery("select * from Win32_PhysicalMemory");
			ManagementObjectSearcher oSearcher = new ManagementObjectSearcher(_OMS, oQuery);
			XmlDocument xmldoc = null;
			XmlElement xmlroot = null;
			ManagementObjectCollection oReturnCollection = oSearcher.Get();
			if (oReturnCollection.Count > 0)
			{
				xmldoc = new XmlDocument();
				// An XmlDocument allows only one root element, so several modules are wrapped in
				// an ITEM root. A single module's own ITEM element becomes the root.
				if (oReturnCollection.Count > 1)
				{
					xmlroot = xmldoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
					xmldoc.AppendChild(xmlroot);
					XMLHelper.XmlSetAttribute(xmldoc, xmlroot, 
						"name", EInventoryItem_WMIClass.MEMORY.ToString());
				}
				int iCount=1;
				String sAdd = "";
				foreach (ManagementObject oReturn in oReturnCollection) 
				{
					XmlElement xmlMain = null;
					if (xmlroot != null)
					{
						xmlMain = xmldoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
						// With four modules the elements are named "MEMORY 1" through "MEMORY 4".
						// A lone module keeps sAdd empty and is named "MEMORY".
						sAdd = " " + iCount.ToString();
					}
					else
					{
						xmlMain = xmldoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
					}
					XMLHelper.XmlSetAttribute(xmldoc, xmlMain, 
						"name", EInventoryItem_WMIClass.MEMORY.ToString() + sAdd);
					if (xmlroot != null)
					{
						xmlroot.AppendChild(xmlMain);					
					}
					else
					{
						xmldoc.AppendChild(xmlMain);
					}
					// Each property has its own try block, so a NullReferenceException on one
					// value skips only that node and the rest are still written.
					try
					{
						if (oReturn["BankLabel"] != null)
						{
							XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlMain, 
								"BankLabel", oReturn["BankLabel"].ToString(),
								"name", "Bank label");
						}
					} 
					catch (NullReferenceException) { }
					try
					{
						if (oReturn["Capacity"] != null)
						{
							float fMem = 0.0f;
							// Capacity arrives in bytes and is parsed from its text as a float so
							// it can be divided down. For example, 8589934592 divided by 1024
							// gives 8388608, and divided by 1024 again gives 8192, stored as
							// "8192Mb" under the Size element.
							if (float.TryParse(oReturn["Capacity"].ToString(), out fMem))
							{
								fMem = fMem / 1024 / 1024;
								XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlMain, 
									"Size", fMem.ToString()+"Mb",
									"name", "Capacity");
							}
							else
							{
								// если преобразование в мегабайты не прошло, то оставляем в байтах
								XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlMain,
									"Size", oReturn["Capacity"].ToString(),
									"name", "Capacity, bytes");
							}
						}
					} 
					catch (NullReferenceException) { }
					try
					{
						if (oReturn["FormFactor"] != null)
						{
							// FormFactor is a numeric code that WMICodeTranslator turns into
							// readable text, and MemoryType below is handled the same way.
							UInt16 iFormFactor = (UInt16)oReturn["FormFactor"];
							XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlMain, 
								"FormFactor", WMICodeTranslator.TranslateMemoryFormFactor(iFormFactor),
								"name", "Form factor");
						}
					} 
					catch (NullReferenceException) { }
					try
					{
						if (oReturn["HotSwappable"] != null)
						{
							XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlMain, 
								"HotSwappable", oReturn["HotSwappable"].ToString(),
								"name", "Is hot-swappable ?");
						}
					} 
					catch (NullReferenceException) { }
					try
					{
						if (oReturn["Manufacturer"] != null)
						{
							XMLHelper.XmlCreateChildTextNode(xmldoc, xmlMain, 
								"Manufacturer", oReturn["Manufacturer"].ToString());
						}
					} 
					catch (NullReferenceException) { }
					try
					{
						if (oReturn["MemoryType"] != null)
						{
							UInt16 iMemoryType = (UInt16)oReturn["MemoryType"];
							XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlMain, 
								"MemoryType", WMICodeTranslator.TranslateMemoryType(iMemoryType),
								"name", "Memory type");
						}
					} 
					catch (NullReferenceException) { }
					try
					{
						if (oReturn["Model"] != null)
						{
							XMLHelper.XmlCreateChildTextNode(xmldoc, xmlMain, 
								"Model", oReturn["Model"].ToString());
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
						if (oReturn["SerialNumber"] != null)
						{
							XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlMain, 
								"SerialNumber", oReturn["SerialNumber"].ToString(),
								"name", "Serial number");
						}
					} 
					catch (NullReferenceException) { }
					try
					{
						if (oReturn["Speed"] != null)
						{
							// Speed is written exactly as WMI returns it, and only the attribute
							// records the unit as MHz.
							XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlMain, 
								"Speed", oReturn["Speed"].ToString(),
								"name", "Speed, MHz");
						}
					} 
					catch (NullReferenceException) { }
					// The counter advances once per module, which keeps the numbered names in
					// query order.
					iCount++;
				}
			}
			return(xmldoc);
        }
	}
}
