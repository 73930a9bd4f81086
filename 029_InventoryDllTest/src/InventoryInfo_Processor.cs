/*
 * Gathers processor inventory from WMI into an XML document and exposes processor details as
 * read-only string properties. CollectInfo runs one Win32_Processor query through the inherited
 * _OMS scope and writes one element per processor. It reads each property in its own try block, so
 * an absent value just drops its child element. SetSingleInfo is a separate path that fills the
 * backing fields from key/value pairs, and CollectInfo neither reads nor writes those fields.
 */
using System;
using System.Linq;
using System.Management;
using System.Xml;
using log4net;

namespace InventoryDllTest
{
    /// <summary>
    /// Every backing field starts as an empty string and is assigned only in SetSingleInfo, so
    /// properties read "" until a matching key arrives.
    /// </summary>
    public class InventoryInfo_Processor : InventoryInfo_Base
    {
        private string _strArchitecture = "";
        public string Architecture
        {
            get { return _strArchitecture; }
        }

        private string _strAvailability = "";
        public string Availability
        {
            get { return _strAvailability; }
        }

        private string _strCaption = "";
        public string Caption
        {
            get { return _strCaption; }
        }

        private string _strCpuStatus = "";
        public string CpuStatus
        {
            get { return _strCpuStatus; }
        }

        private string _strCurrentClockSpeed = "";
        public string CurrentClockSpeed
        {
            get { return _strCurrentClockSpeed; }
        }

        private string _strCurrentVoltage = "";
        public string CurrentVoltage
        {
            get { return _strCurrentVoltage; }
        }

        private string _strDeviceID = "";
        public string DeviceID
        {
            get { return _strDeviceID; }
        }

        private string _strFamily = "";
        public string Family
        {
            get { return _strFamily; }
        }

        private string _strManufacturer = "";
        public string Manufacturer
        {
            get { return _strManufacturer; }
        }

        private string _strMaxClockSpeed = "";
        public string MaxClockSpeed
        {
            get { return _strMaxClockSpeed; }
        }

        private string _strName = "";
        public string Name
        {
            get { return _strName; }
        }

        private string _strProcessorId = "";
        public string ProcessorId
        {
            get { return _strProcessorId; }
        }

        private string _strProcessorType = "";
        public string ProcessorType
        {
            get { return _strProcessorType; }
        }

        private string _strRevision = "";
        public string Revision
        {
            get { return _strRevision; }
        }

        private string _strRole = "";
        public string Role
        {
            get { return _strRole; }
        }

        private string _strSocketDesignation = "";
        public string SocketDesignation
        {
            get { return _strSocketDesignation; }
        }

        private string _strStatus = "";
        public string Status
        {
            get { return _strStatus; }
        }

        private string _strVersion = "";
        public string Version
        {
            get { return _strVersion; }
        }

        /// <summary>
        /// Adds no setup of its own; the fields rely on their initializers.
        /// </summary>
        public InventoryInfo_Processor() : base()
        {
           }

        /// <summary>
        /// The body is empty, but because a finalizer is declared, each instance still passes
        /// through finalization before its memory is reclaimed.
        /// </summary>
        ~InventoryInfo_Processor()
        {

        }

        /// <summary>
        /// Stores val in the field whose enum member name equals the uppercased key. For example,
        /// ("MaxClockSpeed", "3400") becomes MAXCLOCKSPEED and sets _strMaxClockSpeed. Every if
        /// runs, but distinct enum names mean at most one assignment happens. Unknown keys are
        /// ignored silently, a repeated key overwrites the earlier value, and a null s throws at
        /// ToUpper.
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            // Uppercasing lets callers pass any letter case; the match is against the uppercase
            // enum member names, and ToUpper follows the current culture.
            s = s.ToUpper();

            if (s == EInventoryItem_PROCESSOR.ARCHITECTURE.ToString())
            {
                _strArchitecture = val;
            }
            if (s == EInventoryItem_PROCESSOR.AVAILABILITY.ToString())
            {
                _strAvailability = val;
            }
            if (s == EInventoryItem_PROCESSOR.CAPTION.ToString())
            {
                _strCaption = val;
            }
            if (s == EInventoryItem_PROCESSOR.CPUSTATUS.ToString())
            {
                _strCpuStatus = val;
            }
            if (s == EInventoryItem_PROCESSOR.CURRENTCLOCKSPEED.ToString())
            {
                _strCurrentClockSpeed = val;
            }
            if (s == EInventoryItem_PROCESSOR.CURRENTVOLTAGE.ToString())
            {
                _strCurrentVoltage = val;
            }
            if (s == EInventoryItem_PROCESSOR.DEVICEID.ToString())
            {
                _strDeviceID = val;
            }
            if (s == EInventoryItem_PROCESSOR.FAMILY.ToString())
            {
                _strFamily = val;
            }
            if (s == EInventoryItem_PROCESSOR.MANUFACTURER.ToString())
            {
                _strManufacturer = val;
            }
            if (s == EInventoryItem_PROCESSOR.MAXCLOCKSPEED.ToString())
            {
                _strMaxClockSpeed = val;
            }
            if (s == EInventoryItem_PROCESSOR.NAME.ToString())
            {
                _strName = val;
            }
            if (s == EInventoryItem_PROCESSOR.PROCESSORID.ToString())
            {
                _strProcessorId = val;
            }
            if (s == EInventoryItem_PROCESSOR.PROCESSORTYPE.ToString())
            {
                _strProcessorType = val;
            }
            if (s == EInventoryItem_PROCESSOR.REVISION.ToString())
            {
                _strRevision = val;
            }
            if (s == EInventoryItem_PROCESSOR.ROLE.ToString())
            {
                _strRole = val;
            }
            if (s == EInventoryItem_PROCESSOR.SOCKETDESIGNATION.ToString())
            {
                _strSocketDesignation = val;
            }
            if (s == EInventoryItem_PROCESSOR.STATUS.ToString())
            {
                _strStatus = val;
            }
            if (s == EInventoryItem_PROCESSOR.VERSION.ToString())
            {
                _strVersion = val;
            }
        }



        /// <summary>
        /// Returns null when Win32_Processor yields no instances. With one processor, the document
        /// root is a single ITEM element named PROCESSOR. With several processors, an ITEM
        /// container named PROCESSOR holds ELEMENT children named "PROCESSOR 1", "PROCESSOR 2" and
        /// so on, in enumeration order.
        /// </summary>
        public override XmlDocument CollectInfo()
        {
            // Run the WMI queries and save the information into an XML document
            ObjectQuery _oq_processor = new ObjectQuery("select * from Win32_Processor");
            // The inherited _OMS scope is the WMI scope for this query.
            ManagementObjectSearcher _mos_processor = new ManagementObjectSearcher(_OMS, _oq_processor);
            XmlDocument _xmlDoc = null;
            XmlElement _xEleRoot = null;

            // Exceptions from running the query are not caught here and propagate to the caller.
            ManagementObjectCollection _moCollection = _mos_processor.Get();

            // With zero instances, _xmlDoc stays null, and that null is the return value.
            if (_moCollection.Count > 0)
            {
                _xmlDoc = new XmlDocument();

                // If more than one processor is installed, create a container element
                if (_moCollection.Count > 1)
                {
                    // Once set, _xEleRoot stays non-null for the whole loop, which makes every
                    // processor an ELEMENT child of this container.
                    _xEleRoot = _xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    _xmlDoc.AppendChild(_xEleRoot);
                    XMLHelper.XmlSetAttribute(_xmlDoc, _xEleRoot, "name", EInventoryItem_WMIClass.PROCESSOR.ToString());
                }

                // strCount stays "" for a lone processor, so its name attribute is just PROCESSOR.
                int iCount = 1;
                String strCount = "";

                foreach (ManagementObject _moProcessors in _moCollection)
                {
                    XmlElement _xEle = null;

                    // If more than one processor detected, add element "item", and put "element" under it
                    // After that, always put "element" under a container element
                    if (_xEleRoot != null)
                    {
                        _xEle = _xmlDoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        // The first processor gets " 1", and the increment at the end of each pass
                        // gives the next one " 2".
                        strCount = " " + iCount.ToString();
                    }
                    else
                        _xEle = _xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());

                    XMLHelper.XmlSetAttribute(_xmlDoc, _xEle, "name", EInventoryItem_WMIClass.PROCESSOR.ToString() + strCount);

                    // An XmlDocument accepts only one root element, so several processors need the
                    // container, while a single ITEM can be the root itself.
                    if (_xEleRoot != null)
                        _xEleRoot.AppendChild(_xEle);
                    else
                        _xmlDoc.AppendChild(_xEle);



                    // InventoryInfo_Processor
                    // Architecture
                    // -------------
                    try
                    {
                        // The cast unboxes, so the value must be boxed as exactly UInt16. Only
                        // NullReferenceException is swallowed, so an InvalidCastException leaves
                        // CollectInfo.
                        if (_moProcessors["Architecture"] != null)
                        {
                            UInt16 iArchitecture = (UInt16)_moProcessors["Architecture"];
                            // Writes the text WMICodeTranslator returns for the code;
                            // Availability, CpuStatus, Family and ProcessorType below follow the
                            // same pattern.
                            XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, "Architecture", WMICodeTranslator.TranslateProcessorArchitecture(iArchitecture));
                        }
                    }
                    catch (NullReferenceException) { } // Do nothing - the relevant information simply is not available


                    // Availability
                    // ------------
                    try
                    {
                        if (_moProcessors["Availability"] != null)
                        {
                            UInt16 iAvailability = (UInt16)_moProcessors["Availability"];
                            XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, "Availability", WMICodeTranslator.TranslateAvailability(iAvailability));
                        }
                    }
                    catch (NullReferenceException) { }


                    // Caption
                    // -------
                    try
                    {
                        if (_moProcessors["Caption"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, "Caption", _moProcessors["Caption"].ToString());
                        }
                    }
                    catch (NullReferenceException) { }


                    // CpuStatus
                    // ---------
                    try
                    {
                        if (_moProcessors["CpuStatus"] != null)
                        {
                            UInt16 iCpuStatus = (UInt16)_moProcessors["CpuStatus"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "CpuStatus", WMICodeTranslator.TranslateProcessorStatus(iCpuStatus), "name", "CPU status");
                        }
                    }
                    catch (NullReferenceException) { }


                    // CurrentClockSpeed
                    // -----------------
                    try
                    {
                        if (_moProcessors["CurrentClockSpeed"] != null)
                        {
                            // Clock speeds are written as WMI reports them, with no conversion;
                            // the MHz unit appears only in the label attribute.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "CurrentClockSpeed", _moProcessors["CurrentClockSpeed"].ToString(), "name", "Current clock speed, MHz");
                        }
                    }
                    catch (NullReferenceException) { }


                    // CurrentVoltage
                    // --------------
                    try
                    {
                        if (_moProcessors["CurrentVoltage"] != null)
                        {
                            // Written unconverted; the V unit appears only in the label attribute.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "CurrentVoltage", _moProcessors["CurrentVoltage"].ToString(), "name", "Current voltage, V");
                        }
                    }
                    catch (NullReferenceException) { }


                    // DeviceID
                    // --------
                    try
                    {
                        if (_moProcessors["DeviceID"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "DeviceID", _moProcessors["DeviceID"].ToString(), "name", "Device ID");
                        }
                    }
                    catch (NullReferenceException) { }

                
                    // Family
                    // ------
                    try
                    {
                        if (_moProcessors["Family"] != null)
                        {
                            UInt16 iFamily = (UInt16)_moProcessors["Family"];
                            XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, "Family", WMICodeTranslator.TranslateProcessorFamily(iFamily));
                        }
                    }
                    catch (NullReferenceException) { }


                    // Manufacturer
                    // ------------
                    try
                    {
                        if (_moProcessors["Manufacturer"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, "Manufacturer", _moProcessors["Manufacturer"].ToString());
                        }
                    }
                    catch (NullReferenceException) { }


                    // MaxClockSpeed
                    // -------------
                    try
                    {
                        if (_moProcessors["MaxClockSpeed"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "MaxClockSpeed", _moProcessors["MaxClockSpeed"].ToString(), "name", "Maximum clock speed, MHz");
                        }
                    }
                    catch (NullReferenceException) { }


                    // Name
                    // ----
                    try
                    {
                        if (_moProcessors["Name"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, "Name", _moProcessors["Name"].ToString());
                        }
                    }
                    catch (NullReferenceException) { }


                    // ProcessorId
                    // -----------
                    try
                    {
                        if (_moProcessors["ProcessorId"] != null)
                        {
                            // ProcessorId, Revision, Role, Status and Version are written as the
                            // raw value's ToString.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "ProcessorId", _moProcessors["ProcessorId"].ToString(), "name", "Processor ID");
                        }
                    }
                    catch (NullReferenceException) { }


                    // ProcessorType
                    // -------------
                    try
                    {
                        if (_moProcessors["ProcessorType"] != null)
                        {
                            UInt16 iProcessorType = (UInt16)_moProcessors["ProcessorType"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "ProcessorType", WMICodeTranslator.TranslateProcessorType(iProcessorType), "name", "Processor type");
                        }
                    }
                    catch (NullReferenceException) { }


                    // Revision
                    // --------
                    try
                    {
                        if (_moProcessors["Revision"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, "Revision", _moProcessors["Revision"].ToString());
                        }
                    }
                    catch (NullReferenceException) { }


                    // Role
                    // ----
                    try
                    {
                        if (_moProcessors["Role"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, "Role", _moProcessors["Role"].ToString());
                        }
                    }
                    catch (NullReferenceException) { }


                    // SocketDesignation
                    // -----------------
                    try
                    {
                        if (_moProcessors["SocketDesignation"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "SocketDesignation", _moProcessors["SocketDesignation"].ToString(), "name", "Socket type");
                        }
                    }
                    catch (NullReferenceException) { }


                    // Status
                    // ------
                    try
                    {
                        if (_moProcessors["Status"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, "Status", _moProcessors["Status"].ToString());
                        }
                    }
                    catch (NullReferenceException) { }


                    // Version
                    // -------
                    try
                    {
                        if (_moProcessors["Version"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, "Version", _moProcessors["Version"].ToString());
                        }
                    }
                    catch (NullReferenceException) { }

                    // Unlike the printer loop, this runs on every pass, so the numbers in the name
                    // attributes are consecutive.
                    iCount++;


                }
            }
            // This is null when no processors were found, so callers must check before using the
            // document.
            return _xmlDoc;
        }
    }
}
