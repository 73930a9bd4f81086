/*
 * Gathers printer inventory from WMI into an XML document and also holds printer details as
 * read-only string properties. CollectInfo queries Win32_Printer through the inherited _OMS scope
 * and builds one XML element per printer. For each printer that has a Name, it then runs a
 * Win32_PrinterConfiguration query and puts those fields under the same element. SetSingleInfo is
 * a separate inbound path that stores one value per key into the backing fields behind the
 * properties. The two paths share no state: CollectInfo neither reads nor writes those fields, so
 * the properties keep their initial values until a caller feeds SetSingleInfo.
 */
using InventoryDllTest;
using System;
using System.Linq;
using System.Management;
using System.Xml;

namespace InventoryDllTest
{
    /// <summary>
    /// Every property here is get-only, and SetSingleInfo is the only method in this class that
    /// assigns their backing fields.
    /// </summary>
    public class InventoryInfo_Printer : InventoryInfo_Base
    {
        /// <summary>
        /// Fields for the main Win32_Printer properties start as empty strings, so an unset
        /// property reads as "" rather than null.
        /// </summary>
        private string       _strAvailability = "";
        public string Availability
        {
            get {               return _strAvailability;           }
        }

        private string       _strDeviceID = "";
        public string DeviceID
        {
            get { return _strDeviceID; }
        }

        private string       _strDriverName = "";
        public string DriverName
        {
            get { return _strDriverName; }
        }

        private string       _strName = "";
        public string Name
        {
            get { return _strName; }
        }

        private string       _strNetwork = "";
        public string Network
        {
            get { return _strNetwork; }
        }
            
        private string       _strPortName = "";
        public string PortName
        {
            get { return _strPortName; }
        }

        private string       _strPrinterStatus = "";
        public string PrinterStatus
        {
            get { return _strPrinterStatus; }
        }

        private string       _strPrintProcessor = "";
        public string PrintProcessor
        {
            get { return _strPrintProcessor; }
        }

        private string       _strServerName = "";
        public string ServerName 
        {
            get { return _strServerName; }
        }

        // From Attributes ---------------------------------------------------------
        private string       _strQueued;
        /// <summary>
        /// Unlike the fields above, the attribute flag fields from here down to _strPublished have
        /// no initializer. Their properties return null until SetSingleInfo sets them. CollectInfo
        /// writes the matching elements only with the text "True".
        /// </summary>
        public string Queued
        {
            get { return _strQueued; }
        }

        private string       _strDirect;
        /// <summary>
        /// Set by the key SENTDIRECT, not DIRECT; CollectInfo writes the SENTDIRECT element when
        /// attribute bit 2 is set.
        /// </summary>
        public string Direct
        {
            get { return _strDirect; }
        }

        private string       _strDefault;
        /// <summary>
        /// Set by the key DEFAULTPRINTER; CollectInfo writes that element when attribute bit 4 is
        /// set.
        /// </summary>
        public string Default
        {
            get { return _strDefault; }
        }

        private string       _strShared;
        /// <summary>
        /// Matches the SHARED element, which CollectInfo writes when attribute bit 8 is set.
        /// </summary>
        public string Shared
        {
            get { return _strShared; }
        }

        private string       _strHidden;
        /// <summary>
        /// Matches the HIDDEN element, which CollectInfo writes when attribute bit 32 is set.
        /// </summary>
        public string Hidden
        {
            get { return _strHidden; }
        }

        private string       _strLocal;
        /// <summary>
        /// Matches the LOCAL element, which CollectInfo writes when attribute bit 64 is set.
        /// </summary>
        public string Local
        {
            get { return _strLocal; }
        }

        private string       _strEnableDevQ;
        public string EnableDevQ
        {
            get { return _strEnableDevQ; }
        }

        private string       _strKeepPrintedJobs;
        public string KeepPrintedJobs
        {
            get { return _strKeepPrintedJobs; }
        }

        private string       _strDoCompleteFirst;
        public string DoCompleteFirst
        {
            get { return _strDoCompleteFirst; }
        }

        private string       _strWorkOffline;
        public string WorkOffline
        {
            get { return _strWorkOffline; }
        }

        private string       _strEnableBIDI;
        /// <summary>
        /// Matches the ENABLEBIDI element, which CollectInfo writes when attribute bit 2048 is set.
        /// </summary>
        public string EnableBIDI
        {
            get { return _strEnableBIDI; }
        }

        private string       _strRawOnly;
        public string RawOnly
        {
            get { return _strRawOnly; }
        }

        private string       _strPublished;
        /// <summary>
        /// Matches the PUBLISHED element, which CollectInfo writes when attribute bit 8192, the
        /// highest bit tested, is set.
        /// </summary>
        public string Published
        {
            get { return _strPublished; }
        }

        // From Win32_Printer Config Class
        // -------------------------------
        private string _strCollate = "";
        /// <summary>
        /// The configuration fields start as empty strings again. CollectInfo takes the
        /// corresponding values from the Win32_PrinterConfiguration instance matched by printer
        /// name, not from Win32_Printer.
        /// </summary>
        public string Collate
        {
            get { return _strCollate; }
        }

        private string _strColour = "";
        /// <summary>
        /// SetSingleInfo uses the key COLOUR, and CollectInfo writes an element named Colour,
        /// although the WMI property it reads is Color.
        /// </summary>
        public string Colour
        {
            get { return _strColour; }
        }

        private string _strDitherType = "";
        public string DitherType
        {
            get { return _strDitherType; }
        }

        private string _strDriverVersion = "";
        public string DriverVersion
        {
            get { return _strDriverVersion; }
        }

        private string _strDuplex = "";
        public string Duplex
        {
            get { return _strDuplex; }
        }

        private string _strHorizontalResolution = "";
        public string HorizontalResolution
        {
            get { return _strHorizontalResolution; }
        }

        private string _strVerticalResolution = "";
        public string VerticalResolution
        {
            get { return _strVerticalResolution; }
        }

        private string _strICMIntent = "";
        public string ICMIntent
        {
            get { return _strICMIntent; }
        }

        private string _strICMMethod = "";
        public string ICMMethod
        {
            get { return _strICMMethod; }
        }

        private string _strMediaType = "";
        public string MediaType
        {
            get { return _strMediaType; }
        }

        private string _strOrientation = "";
        public string Orientation
        {
            get { return _strOrientation; }
        }

        private string _strPaperSize = "";
        public string PaperSize
        {
            get { return _strPaperSize; }
        }

        private string _strScale = "";
        public string Scale
        {
            get { return _strScale; }
        }

        private string _strTTOption = "";
        /// <summary>
        /// Backed by _strTTOption and set by the key TRUETYPEOPTION; the element CollectInfo writes
        /// for this value is named TTOption.
        /// </summary>
        public string TrueTypeOption
        {
            get { return _strTTOption; }
        }


        /// <summary>
        /// Adds no setup of its own; the fields rely on their initializers, and any other setup
        /// comes from the base constructor.
        /// </summary>
        public InventoryInfo_Printer() : base()
        {
            
        }

        /// <summary>
        /// The body is empty, but because a finalizer is declared, each instance still passes
        /// through finalization before its memory is reclaimed.
        /// </summary>
        ~InventoryInfo_Printer()
        {

        }

        /// <summary>
        /// Stores val in the backing field whose enum member name equals the uppercased key. For
        /// example, ("PortName", "LPT1:") becomes PORTNAME and sets _strPortName. Every if runs,
        /// but enum member names are distinct, so at most one branch matches. An unknown key
        /// changes nothing and raises nothing, and a repeated key overwrites the earlier value. A
        /// null s throws at ToUpper, while a null val is stored as is.
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            // Uppercasing lets callers pass any letter case, because the enum members compared
            // below are all uppercase. ToUpper follows the current culture.
            s = s.ToUpper();

            if (s == EInventoryItem_PRINTER.AVAILABILITY.ToString())
            {
                _strAvailability = val;
            }
            if (s == EInventoryItem_PRINTER.DEVICEID.ToString())
            {
                _strDeviceID = val;
            }
            if (s == EInventoryItem_PRINTER.DRIVERNAME.ToString())
            {
                _strDriverName = val;
            }
            if (s == EInventoryItem_PRINTER.NAME.ToString())
            {
                _strName = val;
            }
            if (s == EInventoryItem_PRINTER.NETWORK.ToString())
            {
                _strNetwork = val;
            }
            if (s == EInventoryItem_PRINTER.PORTNAME.ToString())
            {
                _strPortName = val;
            }
            if (s == EInventoryItem_PRINTER.PRINTERSTATUS.ToString())
            {
                _strPrinterStatus = val;
            }
            if (s == EInventoryItem_PRINTER.PRINTPROCESSOR.ToString())
            {
                _strPrintProcessor = val;
            }
            if (s == EInventoryItem_PRINTER.SERVERNAME.ToString())
            {
                _strServerName = val;
            }
            if (s == EInventoryItem_PRINTER.QUEUED.ToString())
            {
                _strQueued = val;
            }
            // The key names differ from the field names here: SENTDIRECT maps to _strDirect, and
            // below DEFAULTPRINTER maps to _strDefault.
            if (s == EInventoryItem_PRINTER.SENTDIRECT.ToString())
            {
                _strDirect = val;
            }
            if (s == EInventoryItem_PRINTER.DEFAULTPRINTER.ToString())
            {
                _strDefault = val;
            }
            if (s == EInventoryItem_PRINTER.SHARED.ToString())
            {
                _strShared = val;
            }
            if (s == EInventoryItem_PRINTER.HIDDEN.ToString())
            {
                _strHidden = val;
            }
            if (s == EInventoryItem_PRINTER.LOCAL.ToString())
            {
                _strLocal = val;
            }
            if (s == EInventoryItem_PRINTER.ENABLEDEVQ.ToString())
            {
                _strEnableDevQ = val;
            }
            if (s == EInventoryItem_PRINTER.KEEPPRINTEDJOBS.ToString())
            {
                _strKeepPrintedJobs = val;
            }
            if (s == EInventoryItem_PRINTER.DOCOMPLETEFIRST.ToString())
            {
                _strDoCompleteFirst = val;
            }
            if (s == EInventoryItem_PRINTER.WORKOFFLINE.ToString())
            {
                _strWorkOffline = val;
            }
            if (s == EInventoryItem_PRINTER.ENABLEBIDI.ToString())
            {
                _strEnableBIDI = val;
            }
            if (s == EInventoryItem_PRINTER.RAWONLY.ToString())
            {
                _strRawOnly = val;
            }
            if (s == EInventoryItem_PRINTER.PUBLISHED.ToString())
            {
                _strPublished = val;
            }
            if (s == EInventoryItem_PRINTER.COLLATE.ToString())
            {
                _strCollate = val;
            }
            if (s == EInventoryItem_PRINTER.COLOUR.ToString())
            {
                _strColour = val;
            }
            if (s == EInventoryItem_PRINTER.DRIVERVERSION.ToString())
            {
                _strDriverVersion = val;
            }
            if (s == EInventoryItem_PRINTER.DUPLEX.ToString())
            {
                _strDuplex = val;
            }
            if (s == EInventoryItem_PRINTER.HORIZONTALRESOLUTION.ToString())
            {
                _strHorizontalResolution = val;
            }
            if (s == EInventoryItem_PRINTER.VERTICALRESOLUTION.ToString())
            {
                _strVerticalResolution = val;
            }
            if (s == EInventoryItem_PRINTER.ICMINTENT.ToString())
            {
                _strICMIntent = val;
            }
            if (s == EInventoryItem_PRINTER.ICMMETHOD.ToString())
            {
                _strICMMethod = val;
            }
            if (s == EInventoryItem_PRINTER.MEDIATYPE.ToString())
            {
                _strMediaType = val;
            }
            if (s == EInventoryItem_PRINTER.ORIENTATION.ToString())
            {
                _strOrientation = val;
            }
            if (s == EInventoryItem_PRINTER.PAPERSIZE.ToString())
            {
                _strPaperSize = val;
            }
            if (s == EInventoryItem_PRINTER.SCALE.ToString())
            {
                _strScale = val;
            }
            // TRUETYPEOPTION maps to _strTTOption, so a key taken from the element name TTOption
            // would not reach this field.
            if (s == EInventoryItem_PRINTER.TRUETYPEOPTION.ToString())
            {
                _strTTOption = val;
            }
        }


        /// <summary>
        /// Returns null when the Win32_Printer query yields no instances; otherwise it returns a
        /// new document. With one printer, the root is a single ITEM element whose name attribute
        /// is PRINTER. With several printers, the root is an ITEM container named PRINTER that
        /// holds one ELEMENT per printer, named "PRINTER 1", "PRINTER 2" and so on. Each WMI
        /// property is read in its own try block and written only when it is non-null, so a missing
        /// property just leaves out its child.
        /// </summary>
        public override XmlDocument CollectInfo()
        {
           // Run the WMI queries and save the information into an XML document
            ObjectQuery _oq_printer = new ObjectQuery("select * from Win32_Printer");
            // The inherited _OMS scope is the WMI scope for both queries in this method.
            ManagementObjectSearcher _mos_printer = new ManagementObjectSearcher(_OMS, _oq_printer);
            XmlDocument _xmlDoc = null;
            XmlElement _xEleRoot = null;

            // No code around Get or the Count checks catches exceptions, so a failing query
            // propagates to the caller.
            ManagementObjectCollection _moCollection = _mos_printer.Get();

            // With zero instances all XML work is skipped and _xmlDoc stays null, which is what
            // the caller receives.
            if (_moCollection.Count > 0)
            {
                _xmlDoc = new XmlDocument();

                // If more than one printer is installed, create a container element
                if (_moCollection.Count > 1)
                {
                    // With more than one printer, _xEleRoot becomes the document root and stays
                    // non-null for the whole loop, which makes each printer an ELEMENT child
                    // instead of an ITEM.
                    _xEleRoot = _xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    _xmlDoc.AppendChild(_xEleRoot);
                    XMLHelper.XmlSetAttribute(_xmlDoc, _xEleRoot, "name", EInventoryItem_WMIClass.PRINTER.ToString());
                }

                // iCount supplies the number in each element's name attribute. strCount stays ""
                // when there is only one printer, so that printer is named just PRINTER.
                int iCount = 1;
                String strCount = "";

                foreach (ManagementObject _moPrinters in _moCollection)
                {
                    XmlElement _xEle = null;

                    // If more than one printer detected, add element "item", and put "element" under it
                    // After that, always put "element" under a container element
                    if (_xEleRoot != null)
                    {
                        _xEle = _xmlDoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        // With iCount at 2, this gives " 2", and the attribute below becomes
                        // "PRINTER 2".
                        strCount = " " + iCount.ToString();
                    }
                    else
                        _xEle = _xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());

                    XMLHelper.XmlSetAttribute(_xmlDoc, _xEle, "name", EInventoryItem_WMIClass.PRINTER.ToString() + strCount);

                    // An XmlDocument accepts only one root element. That is why a lone printer's
                    // ITEM becomes the root itself, while several printers must hang under the
                    // container.
                    if (_xEleRoot != null)
                        _xEleRoot.AppendChild(_xEle);
                    else
                        _xmlDoc.AppendChild(_xEle);

                    // InventoryInfo_Printer
                    // Availability
                    // -------------
                    try
                    {
                        // The null check skips absent properties. The cast unboxes, so it needs
                        // the boxed value to be exactly UInt16. Only NullReferenceException is
                        // swallowed here, so any other exception leaves CollectInfo.
                        if (_moPrinters["Availability"] != null)
                        {
                            UInt16 iAvailability = (UInt16)_moPrinters["Availability"];
                            // Writes the text that WMICodeTranslator returns for the numeric code,
                            // not the code itself.
                            XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, "Availability", WMICodeTranslator.TranslateAvailability(iAvailability));
                        }
                    }
                    catch (NullReferenceException) { } // Do nothing - the relevant information simply is not available


                    // DeviceID
                    // --------
                    try
                    {
                        if (_moPrinters["DeviceID"] != null)
                        {
                            // This helper also receives a "name" attribute with a readable label,
                            // here "Device ID"; those labels exist only as literals in these
                            // calls.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "DeviceID", _moPrinters["DeviceID"].ToString(), "name", "Device ID");
                        }
                    }
                    catch (NullReferenceException) { }
                
                    
                    // DriverName
                    // ----------
                    try
                    {
                        if (_moPrinters["DriverName"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "DriverName", _moPrinters["DriverName"].ToString(),"name","Driver name");
                        }
                    }
                    catch (NullReferenceException) { }
                
                
                    // Name
                    // ----
                    try
                    {
                        if (_moPrinters["Name"] != null)
                        {
                            // Name is written without a label attribute, and the configuration
                            // lookup further down reads it again.
                            XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, "Name", _moPrinters["Name"].ToString());
                        }
                    }
                    catch (NullReferenceException) { }
                
                
                    // Network
                    // -------
                    try
                    {
                        if (_moPrinters["Network"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "Network", _moPrinters["Network"].ToString(), "name", "Is network printer?");
                        }
                    }
                    catch (NullReferenceException) { }
                    
                    
                    // PortName
                    // --------
                    try
                    {
                        if (_moPrinters["PortName"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "PortName", _moPrinters["PortName"].ToString(), "name", "Port that is used to transmit data to a printer");
                        }
                    }
                    catch (NullReferenceException) { }
                    
                    
                    // PrinterStatus
                    // -------------
                    try
                    {
                        if (_moPrinters["PrinterStatus"] != null)
                        {
                            // Same unboxing rule as Availability: the value must be boxed as
                            // UInt16, and the element holds the translated text.
                            UInt16 iPrinterStatus = (UInt16)_moPrinters["PrinterStatus"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "PrinterStatus", WMICodeTranslator.TranslatePrinterStatus(iPrinterStatus), "name", "Status of printer");
                        }
                    }
                    catch (NullReferenceException) { }
                
                        
                    // PrintProcessor
                    // --------------
                    try
                    {
                        if (_moPrinters["PrintProcessor"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "PrintProcessor", _moPrinters["PrintProcessor"].ToString(), "name", "Name of the print spooler that handles print jobs");
                        }
                    }
                    catch (NullReferenceException) { }
                
                        
                    // ServerName
                    // ----------
                    try
                    {
                        if (_moPrinters["ServerName"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "ServerName", _moPrinters["ServerName"].ToString(), "name", "Name of the server that controls the printer");
                        }
                    }
                    catch (NullReferenceException) { }
                
                
                    // Attributes
                    // ----------
                    try
                    {
                        // Win32_Printer Attributes is a bit mask. Each tested bit becomes its own
                        // child element instead of a single numeric value.
                        if (_moPrinters["Attributes"] != null)
                        {
                            // Unboxed as uint, so a value boxed as any other type throws
                            // InvalidCastException, which this try does not catch.
                            uint iAttributes = (uint)_moPrinters["Attributes"];

                            // Each set bit adds a child named after the enum member with the text
                            // "True". A clear bit adds nothing, so absence means false. For
                            // example, Attributes 76 = 64 + 8 + 4 adds LOCAL, SHARED and
                            // DEFAULTPRINTER. These element names equal the SetSingleInfo keys for
                            // the same fields.
                            if ((iAttributes & 1) > 0)
                                XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, EInventoryItem_PRINTER.QUEUED.ToString(), "True");

                            if ((iAttributes & 2) > 0)
                                XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, EInventoryItem_PRINTER.SENTDIRECT.ToString(), "True");

                            if ((iAttributes & 4) > 0)
                                XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, EInventoryItem_PRINTER.DEFAULTPRINTER.ToString(), "True");

                            if ((iAttributes & 8) > 0)
                                XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, EInventoryItem_PRINTER.SHARED.ToString(), "True");

                            // The tested values jump from 8 to 32, so bit 16 produces no element.
                            if ((iAttributes & 32) > 0)
                                XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, EInventoryItem_PRINTER.HIDDEN.ToString(), "True");

                            if ((iAttributes & 64) > 0)
                                XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, EInventoryItem_PRINTER.LOCAL.ToString(), "True");

                            if ((iAttributes & 128) > 0)
                                XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, EInventoryItem_PRINTER.ENABLEDEVQ.ToString(), "True");

                            if ((iAttributes & 256) > 0)
                                XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, EInventoryItem_PRINTER.KEEPPRINTEDJOBS.ToString(), "True");

                            if ((iAttributes & 512) > 0)
                                XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, EInventoryItem_PRINTER.DOCOMPLETEFIRST.ToString(), "True");

                            if ((iAttributes & 1024) > 0)
                                XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, EInventoryItem_PRINTER.WORKOFFLINE.ToString(), "True");

                            if ((iAttributes & 2048) > 0)
                                XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, EInventoryItem_PRINTER.ENABLEBIDI.ToString(), "True");

                            if ((iAttributes & 4096) > 0)
                                XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, EInventoryItem_PRINTER.RAWONLY.ToString(), "True");

                            if ((iAttributes & 8192) > 0)
                                XMLHelper.XmlCreateChildTextNode(_xmlDoc, _xEle, EInventoryItem_PRINTER.PUBLISHED.ToString(), "True");
                        }
                    }
                    catch (NullReferenceException) { }
                
                    // Printer configuration
                    // ----------------
                    try
                    {
                        // The configuration lookup is keyed by the printer name, so a printer
                        // without a Name gets no configuration fields. The catch (Exception) at
                        // the end of this block swallows anything thrown inside it, including the
                        // query and the casts. Such an exception ends this printer's configuration
                        // output early without failing the method.
                        if (_moPrinters["Name"] != null)
                        {
                            // Escapes the name for a WQL string literal. Backslashes are doubled
                            // first, and then each quote is prefixed with a backslash; the reverse
                            // order would double the backslashes just added. Example: \\srv\HP's
                            // becomes \\\\srv\\HP\'s.
                            string strEscapedName = _moPrinters["Name"].ToString().Replace("\\", "\\\\").Replace("'", "\\'");
                            // The escaped name sits between single quotes, so an unescaped quote
                            // in a printer name would end the literal early.
                            ObjectQuery _oq_INFO = new ObjectQuery(@"select * from Win32_PrinterConfiguration where Name='" + strEscapedName + @"'");
                            ManagementObjectSearcher _mos_INFO = new ManagementObjectSearcher(_OMS, _oq_INFO);
                            ManagementObjectCollection _moc_INFO = _mos_INFO.Get();

                            if (_moc_INFO != null)
                            {
                        
                                // Every matching configuration instance appends its fields to the
                                // same printer element, so more than one match would add repeated
                                // child names.
                                foreach (ManagementObject _moINFO in _moc_INFO)
                                {
                                    
                                    // Collate
                                    try
                                    {
                                        // Collate is the only field whose block also catches
                                        // ManagementException. In the other blocks such an
                                        // exception reaches the outer catch and skips the
                                        // remaining configuration fields.
                                        if (_moINFO["Collate"] != null)
                                        {
                                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "Collate", _moINFO["Collate"].ToString(), "name", "Pages that are printed should be collated");
                                        }
                                    }
                                    catch (NullReferenceException) { }
                                    catch (ManagementException) { }

                                    // Colour
                                    try
                                    {
                                        if (_moINFO["Color"] != null)
                                        {
                                            // Reads the WMI property Color as a uint and writes
                                            // the translated text under the element name Colour.
                                            uint iColour = (uint)_moINFO["Color"];
                                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "Colour", WMICodeTranslator.TranslatePrintColour(iColour), "name", "Colour mode");
                                        }
                                    }
                                    catch (NullReferenceException) { }


                                    // DitherType
                                    try
                                    {
                                        if (_moINFO["DitherType"] != null)
                                        {
                                            uint iDitherType = (uint)_moINFO["DitherType"];
                                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "DitherType", WMICodeTranslator.TranslateDitherType(iDitherType), "name", "Dither type of the printer");
                                        }
                                    }
                                    catch (NullReferenceException) { }


                                    // DriverVersion
                                    try
                                    {
                                        if (_moINFO["DriverVersion"] != null)
                                        {
                                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "DriverVersion", _moINFO["DriverVersion"].ToString(), "name", "Version number of the printer driver");
                                        }
                                    }
                                    catch (NullReferenceException) { }


                                    // Duplex
                                    try
                                    {
                                        if (_moINFO["Duplex"] != null)
                                        {
                                            // Duplex, the resolutions, PaperSize and Scale are
                                            // written as the raw value's ToString; only the units
                                            // given in their labels describe them.
                                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "Duplex", _moINFO["Duplex"].ToString(), "name", "Printing is done on both sides");
                                        }
                                    }
                                    catch (NullReferenceException) { }


                                    // HorizontalResolution
                                    try
                                    {
                                        if (_moINFO["HorizontalResolution"] != null)
                                        {
                                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "HorizontalResolution", _moINFO["HorizontalResolution"].ToString(), "name", "Print resolution along the X axis (width), dots per inch");
                                        }
                                    }
                                    catch (NullReferenceException) { }


                                    // VerticalResolution
                                    try
                                    {
                                        if (_moINFO["VerticalResolution"] != null)
                                        {
                                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "VerticalResolution", _moINFO["VerticalResolution"].ToString(), "name", "Print resolution along the Y axis (width), dots per inch");
                                        }
                                    }
                                    catch (NullReferenceException) { }


                                    // ICMIntent
                                    try
                                    {
                                        if (_moINFO["ICMIntent"] != null)
                                        {
                                            uint iICMIntent = (uint)_moINFO["ICMIntent"];
                                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "ICMIntent", WMICodeTranslator.TranslatePrintIcmIntent(iICMIntent), "name", "Color matching method");
                                        }
                                    }
                                    catch (NullReferenceException) { }


                                    // ICMMethod
                                    try
                                    {
                                        if (_moINFO["ICMMethod"] != null)
                                        {
                                            uint iICMMethod = (uint)_moINFO["ICMMethod"];
                                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "ICMMethod", WMICodeTranslator.TranslatePrintIcmMethod(iICMMethod), "name", "How ICM is handled");
                                        }
                                    }
                                    catch (NullReferenceException) { }


                                    // MediaType
                                    try
                                    {
                                        if (_moINFO["MediaType"] != null)
                                        {
                                            uint iMediaType = (uint)_moINFO["MediaType"];
                                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "MediaType", WMICodeTranslator.TranslatePrintMediaType(iMediaType), "name", "Type of media being printed on");
                                        }
                                    }
                                    catch (NullReferenceException) { }


                                    // Orientation
                                    try
                                    {
                                        if (_moINFO["Orientation"] != null)
                                        {
                                            uint iOrientation = (uint)_moINFO["Orientation"];
                                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "Orientation", WMICodeTranslator.TranslatePrintOrientation(iOrientation), "name", "Printing orientation of the paper");
                                        }
                                    }
                                    catch (NullReferenceException) { }


                                    // PaperSize
                                    try
                                    {
                                        if (_moINFO["PaperSize"] != null)
                                        {
                                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "PaperSize", _moINFO["PaperSize"].ToString(), "name", "Size of the paper");
                                        }
                                    }
                                    catch (NullReferenceException) { }


                                    // Scale
                                    try
                                    {
                                        if (_moINFO["Scale"] != null)
                                        {
                                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "Scale", _moINFO["Scale"].ToString(), "name", "Factor by which the printed output is to be scaled, %");
                                        }
                                    }
                                    catch (NullReferenceException) { }


                                    // TTOption
                                    try
                                    {
                                        if (_moINFO["TTOption"] != null)
                                        {
                                            // TTOption is written under its WMI name, while the
                                            // matching SetSingleInfo key is TRUETYPEOPTION.
                                            uint iTTOption = (uint)_moINFO["TTOption"];
                                            XMLHelper.XmlCreateChildTextNodeWithAttribute(_xmlDoc, _xEle, "TTOption", WMICodeTranslator.TranslatePrintTrueTypeOption(iTTOption), "name", "How TrueType(r) fonts should be printed");
                                        }
                                    }
                                    catch (NullReferenceException) { }
                                }

                                // iCount advances only on this path: inside the named-printer
                                // branch, after the configuration query has returned a collection.
                                // Printers that skip this path leave the counter unchanged.
                                iCount++;
                            }
                        }
                    }
                    catch (Exception) {  }

      
                }
            }
            // This is null when no printers were found, so callers must check before using the
            // document.
            return _xmlDoc;
        }
    }
}
