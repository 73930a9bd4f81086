/*
 * Collects details of every plain telephone (POTS) modem through the WMI class Win32_POTSModem and
 * returns them as an XmlDocument. It also stores string values handed in by key, which the
 * read-only properties expose. CollectInfo runs the query against the scope in the inherited _OMS
 * field and builds one XML element per modem. SetSingleInfo fills the private fields by matching a
 * key against enum member names. The two paths share no state: CollectInfo never writes the
 * fields, and SetSingleInfo never touches XML.
 */
using System;
using System.Xml;
using System.Management;

namespace InventoryDllTest
{
    /// <summary>
    /// Inventory entry for POTS modems that plugs into the shared InventoryInfo_Base contract
    /// through the SetSingleInfo and CollectInfo overrides.
    /// </summary>
    public class InventoryInfo_POTSModem : InventoryInfo_Base
    {
        #region PRIVATE VARIABLES

        /// <summary>
        /// Every field starts as an empty string and changes only through SetSingleInfo, so a
        /// property reads "" until its key has been supplied.
        /// </summary>
        private string _strAnswerMode	            = "";
        private string _strAttachedTo	            = "";
        private string _strAvailability	            = "";
        private string _strDeviceID	                = "";
        private string _strDeviceType               = "";
        private string _strDialType                 = "";
        private string _strDriverDate               = "";
        private string _strModel                    = "";
        private string _strModemInfPath             = "";
        private string _strPortSubClass             = "";
        private string _strPrefix                   = "";
        private string _strProviderName             = "";
        private string _strRingsBeforeAnswer        = "";
        private string _strStatus                   = "";
        private string _strStringFormat             = "";
        private string _strSupportsCallback         = "";
        private string _strTimeOfLastReset          = "";

        #endregion

        #region PUBLIC INTERFACE

        // Properties
        public string AnswerMode
        {
            // Each property is get-only and returns its backing field, so callers cannot change a
            // value except by passing a key and value to SetSingleInfo.
            get { return _strAnswerMode; }
        }
        public string AttachedTo
        {
            get { return _strAttachedTo; }
        }
        public string Availability
        {
            get { return _strAvailability; }
        }
        public string DeviceID
        {
            get { return _strDeviceID; }
        }
        public string DeviceType
        {
            get { return _strDeviceType; }
        }
        public string DialType
        {
            get { return _strDialType; }
        }
        public string DriverDate
        {
            get { return _strDriverDate; }
        }
        public string Model
        {
            get { return _strModel; }
        }
        public string ModemInfPath
        {
            get { return _strModemInfPath; }
        }
        public string PortSubClass
        {
            get { return _strPortSubClass; }
        }
        public string Prefix
        {
            get { return _strPrefix; }
        }
        public string ProviderName
        {
            get { return _strProviderName; }
        }
        public string RingsBeforeAnswer
        {
            get { return _strRingsBeforeAnswer; }
        }
        public string Status
        {
            get { return _strStatus; }
        }
        public string StringFormat
        {
            get { return _strStringFormat; }
        }
        public string SupportsCallback
        {
            get { return _strSupportsCallback; }
        }
        public string TimeOfLastReset
        {
            get { return _strTimeOfLastReset; }
        }
        
        // Functions
        public InventoryInfo_POTSModem()
        {
        }

        /// <summary>
        /// The finalizer has an empty body and releases nothing.
        /// </summary>
        ~InventoryInfo_POTSModem()
        {
        }

        /// <summary>
        /// Stores val in the field whose enum name matches s. Enum ToString yields the member name,
        /// so after uppercasing, "model" becomes "MODEL", matches EInventoryItem_POTSMODEM.MODEL
        /// and sets _strModel. A key that matches no member is silently ignored. A null s throws at
        /// ToUpper.
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            // Uppercasing lets callers pass keys in any letter case, because every enum member
            // compared below is written in upper case.
            s = s.ToUpper();

            // The checks are separate ifs rather than else-if, so every comparison runs even after
            // a match, and at most one can succeed because the member names differ.
            if (s == EInventoryItem_POTSMODEM.ANSWERMODE.ToString())
            {
                _strAnswerMode = val;
            }

            if (s == EInventoryItem_POTSMODEM.ATTACHEDTO.ToString())
            {
                _strAttachedTo = val;
            }

            if (s == EInventoryItem_POTSMODEM.AVAILABILITY.ToString())
            {
                _strAvailability = val;
            }

            if (s == EInventoryItem_POTSMODEM.DEVICEID.ToString())
            {
                _strDeviceID = val;
            }

            if (s == EInventoryItem_POTSMODEM.DEVICETYPE.ToString())
            {
                _strDeviceType = val;
            }

            if (s == EInventoryItem_POTSMODEM.DIALTYPE.ToString())
            {
                _strDialType = val;
            }

            if (s == EInventoryItem_POTSMODEM.DRIVERDATE.ToString())
            {
                _strDriverDate = val;
            }

            if (s == EInventoryItem_POTSMODEM.MODEL.ToString())
            {
                _strModel = val;
            }

            if (s == EInventoryItem_POTSMODEM.MODEMINFPATH.ToString())
            {
                _strModemInfPath = val;
            }

            if (s == EInventoryItem_POTSMODEM.PORTSUBCLASS.ToString())
            {
                _strPortSubClass = val;
            }

            if (s == EInventoryItem_POTSMODEM.PREFIX.ToString())
            {
                _strPrefix = val;
            }

            if (s == EInventoryItem_POTSMODEM.PROVIDERNAME.ToString())
            {
                _strProviderName = val;
            }

            if (s == EInventoryItem_POTSMODEM.RINGSBEFOREANSWER.ToString())
            {
                _strRingsBeforeAnswer = val;
            }

            if (s == EInventoryItem_POTSMODEM.STATUS.ToString())
            {
                _strStatus = val;
            }

            if (s == EInventoryItem_POTSMODEM.STRINGFORMAT.ToString())
            {
                _strStringFormat = val;
            }

            if (s == EInventoryItem_POTSMODEM.SUPPORTSCALLBACK.ToString())
            {
                _strSupportsCallback = val;
            }

            if (s == EInventoryItem_POTSMODEM.TIMEOFLASTRESET.ToString())
            {
                // Calling again with the same key overwrites the earlier value, so the last call
                // wins.
                _strTimeOfLastReset = val;
            }
        }

		/// <summary>
		/// Returns null when the query finds no modem. With exactly one modem it returns a document
		/// whose root is a single ITEM element. With two or more it returns an ITEM root named
		/// POTSMODEM that wraps one ELEMENT per modem. Each modem element gets a child for each
		/// property WMI reports as non-null.
		/// </summary>
		public override XmlDocument CollectInfo()
		{
			// Variables
			ObjectQuery objOQ = new ObjectQuery("select * from Win32_POTSModem");
			// The searcher takes the inherited _OMS as its scope, so that field must be set before
			// this method runs.
			ManagementObjectSearcher objMOS = new ManagementObjectSearcher(_OMS, objOQ);

			XmlDocument objXMLResult = null;
			XmlElement objXMLElementParent = null;
			ManagementObjectCollection objMOC;

			// Get executes the WQL query, and the resulting collection is both counted and
			// enumerated below.
			objMOC = objMOS.Get();
			// if the object count is greater than 0, then there are items of the above type found.
			if (objMOC.Count > 0)
			{
				// The document is created only inside the Count check, so a machine with no modems
				// makes the method return null rather than an empty document.
				objXMLResult = new XmlDocument();

				// An XML document allows only one root element, so several modems need a shared
				// ITEM parent to hold them.
				if (objMOC.Count > 1)
				{
					// if we have more than one item of the above type, then we need to create a parent node.
					objXMLElementParent = objXMLResult.CreateElement(EInventoryItem_Main.ITEM.ToString());
					objXMLResult.AppendChild(objXMLElementParent);
                    // The parent's name attribute carries the WMI class name without any number.
                    XMLHelper.XmlSetAttribute(objXMLResult, objXMLElementParent, "name", EInventoryItem_WMIClass.POTSMODEM.ToString());
				}

				// i numbers the modems from 1, and strSuffix stays empty when there is no parent,
				// so a lone modem is named just POTSMODEM.
				int i = 1;
				string strSuffix = "";
				foreach (ManagementObject objMO in objMOC)
				{
					XmlElement objXMLElement = null;
					if (objXMLElementParent != null)
					{
						objXMLElement = objXMLResult.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
						// With a parent, each child is renamed with its position. For two modems
						// this gives "POTSMODEM 1" and "POTSMODEM 2".
						strSuffix = " " + i.ToString();
					}
					else
					{
						objXMLElement = objXMLResult.CreateElement(EInventoryItem_Main.ITEM.ToString());
					}
                    XMLHelper.XmlSetAttribute(objXMLResult, objXMLElement, "name", EInventoryItem_WMIClass.POTSMODEM.ToString() + strSuffix);

					if (objXMLElementParent != null)
					{
						objXMLElementParent.AppendChild(objXMLElement);
					}
					else
					{
						// Without a parent, the single modem element becomes the document root,
						// which is valid only because Count was exactly 1.
						objXMLResult.AppendChild(objXMLElement);
					}

                    // Each property sits in its own try, so a NullReferenceException skips just
                    // that one property. Any other exception type, such as a failed unboxing cast
                    // or a WMI error, is not caught and leaves CollectInfo.
                    try
                    {
                        if (objMO["AnswerMode"] != null)
                        {
                            // Unboxing requires the boxed value to be exactly UInt16. The numeric
                            // code is then turned into text by WMICodeTranslator before it is
                            // written.
                            UInt16 uint16AnswerMode = (UInt16)objMO["AnswerMode"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(objXMLResult, objXMLElement, "AnswerMode", WMICodeTranslator.TranslateAnswerMode(uint16AnswerMode), "name", "Auto-answer/call-back setting for the modem");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["AttachedTo"] != null)
                        {
                            // Writes the raw string value, with a readable description in a name
                            // attribute.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(objXMLResult, objXMLElement, "AttachedTo", objMO["AttachedTo"].ToString(), "name", "Port to which this modem is attached");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["Availability"] != null)
                        {
                            UInt16 uint16Availability = (UInt16)objMO["Availability"];
                            // Unlike most properties here, Availability is written without a name
                            // attribute, through the plain text-node helper.
                            XMLHelper.XmlCreateChildTextNode(objXMLResult, objXMLElement, "Availability", WMICodeTranslator.TranslateAvailability(uint16Availability));
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["DeviceID"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(objXMLResult, objXMLElement, "DeviceID", objMO["DeviceID"].ToString(), "name", "Device ID");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["DeviceType"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(objXMLResult, objXMLElement, "DeviceType", objMO["DeviceType"].ToString(), "name", "Physical type of the modem");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["DialType"] != null)
                        {
                            // The dial code goes through TranslateDialTone rather than a method
                            // named for dial type.
                            UInt16 uint16DialType = (UInt16)objMO["DialType"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(objXMLResult, objXMLElement, "DialType", WMICodeTranslator.TranslateDialTone(uint16DialType), "name", "Type of dialing method used");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["DriverDate"] != null)
                        {
                            // The date is passed to TranslateDate as the string WMI returns, and
                            // the translated text is what ends up in the XML.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(objXMLResult, objXMLElement, "DriverDate", WMICodeTranslator.TranslateDate(objMO["DriverDate"].ToString()), "name", "Date of the modem driver");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["Model"] != null)
                        {
                            // Model is written as plain text without a description attribute, like
                            // Availability and Status.
                            XMLHelper.XmlCreateChildTextNode(objXMLResult, objXMLElement, "Model", objMO["Model"].ToString());
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["ModemInfPath"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(objXMLResult, objXMLElement, "ModemInfPath", objMO["ModemInfPath"].ToString(), "name", "Path to this modem's .inf file");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["PortSubClass"] != null)
                        {
                            // PortSubClass is converted with ToString before translation, so
                            // TranslateModemPort receives a string rather than the numeric code.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(objXMLResult, objXMLElement, "PortSubClass", WMICodeTranslator.TranslateModemPort(objMO["PortSubClass"].ToString()), "name", "Definition of the port used for this modem");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["Prefix"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(objXMLResult, objXMLElement, "Prefix", objMO["Prefix"].ToString(), "name", "Dialing prefix used to access an outside line");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["ProviderName"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(objXMLResult, objXMLElement, "ProviderName", objMO["ProviderName"].ToString(), "name", "Provider name");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["RingsBeforeAnswer"] != null)
                        {
                            // The ring count is written as its raw ToString text with no
                            // translation.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(objXMLResult, objXMLElement, "RingsBeforeAnswer", objMO["RingsBeforeAnswer"].ToString(), "name", "Number of rings before the modem answers an incoming call");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["Status"] != null)
                        {
                            // Status is stored verbatim as WMI reports it.
                            XMLHelper.XmlCreateChildTextNode(objXMLResult, objXMLElement, "Status", objMO["Status"].ToString());
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["StringFormat"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(objXMLResult, objXMLElement, "StringFormat", objMO["StringFormat"].ToString(), "name", "Type of characters used for text passed through the modem");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["SupportsCallback"] != null)
                        {
                            // The value is written as its ToString text with no translation.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(objXMLResult, objXMLElement, "SupportsCallback", objMO["SupportsCallback"].ToString(), "name", "Modem supports call-back");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        if (objMO["TimeOfLastReset"] != null)
                        {
                            // TimeOfLastReset uses the same date translation as DriverDate.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(objXMLResult, objXMLElement, "TimeOfLastReset", WMICodeTranslator.TranslateDate(objMO["TimeOfLastReset"].ToString()), "name", "Date and time the modem was last reset");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    try
                    {
                        // CountriesSupported has no matching field or property and appears only in
                        // the XML output.
                        if (objMO["CountriesSupported"] != null)
                        {
                            int j = 1;
                            // The cast assumes WMI returns a string array. A value of another type
                            // throws InvalidCastException, which the catch below does not handle.
                            string[] strTmp = (string[])objMO["CountriesSupported"];
                            // An empty array writes nothing, not even the "Countries supported:"
                            // header.
                            if (strTmp.GetLength(0) > 0)
                            {
                                // The header and the Country entries are all given objXMLElement
                                // as their parent, so the entries follow the header as siblings
                                // rather than nesting inside it.
                                XMLHelper.XmlCreateChildNodeWithAttribute(objXMLResult, objXMLElement, "CountriesSupported", "name", "Countries supported:");
                                foreach (string strValue in strTmp)
                                {
                                    // j numbers the entries from 1. ["A","B"] yields Country1 with
                                    // text A and name "Country 1", then Country2 with text B and
                                    // name "Country 2".
                                    XMLHelper.XmlCreateChildTextNodeWithAttribute(objXMLResult, objXMLElement, "Country" + j.ToString(), strValue, "name", "Country " + j.ToString());
                                    j++;
                                }
                            }
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }

                    // i advances once per modem. It affects names only when a parent exists,
                    // because strSuffix is set only in that branch.
                    i++;
				}
			}

			// Returns either null (no modems) or the built document. The searcher and collection
			// are not disposed here.
			return objXMLResult;
		}

		#endregion
    }
}
