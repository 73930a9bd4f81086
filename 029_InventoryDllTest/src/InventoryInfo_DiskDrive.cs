/*
 * Reads every Win32_DiskDrive instance through WMI into an XmlDocument, and for each drive also
 * writes a free-space value that a provider looks up by the drive's DeviceID. One drive becomes
 * the document element itself; several become numbered element children of an item root. Size
 * values are divided down and suffixed "Mb" when they parse as numbers. SetSingleInfo separately
 * fills the string fields behind the read-only properties by name and accepts a few alternate
 * names; CollectInfo neither reads nor writes those fields.
 */
using System;
using System.Management;
using System.Xml;
using FenviRen.Providers;
using log4net;

namespace InventoryDllTest
{
    /* 
     * Collect info from the HDD
     */
    public class InventoryInfo_DiskDrive : InventoryInfo_Base
    { // InventoryInfo_DiskDrive

        // Public properties
        public string Availability
        { // Availability
            get
            {
                return _strAvailability;
            }
        } // Availability

        // Bytes
        public string Bytes
        { // Bytes
            get
            {
                return _strBytes;
            }
        } // Bytes

        // DeviceID
        public string DeviceID
        { // DeviceID
            get
            {
                return _strDevID;
            }
        } // DeviceID

        // Index
        public string Index
        { // Index
            get
            {
                return _strIndex;
            }
        } // Index

        // Interface
        public string Interface
        { // Interface
            get
            {
                return _strInterface;
            }
        } // Interface

        // Manufacturer
        public string Manufacturer
        { // Manufacturer
            get
            {
                return _strMan;
            }
        } // Manufacturer

        // MaxSize
        public string MaxSize
        { // MaxSize
            get
            {
                return _strMaxSize;
            }
        } // MaxSize

        // MediaType
        public string MediaType
        { // MediaType
            get
            {
                return _strMediaType;
            }
        } // MediaType

        // Model
        public string Model
        { // Model
            get
            {
                return _strModel;
            }
        } // Model

        // Name
        public string Name
        { // Name
            get
            {
                return _strName;
            }
        } // Name

        // Status
        public string Status
        { // Status
            get
            {
                return _strStatus;
            }
        } // Status

        /// <summary>
        /// Returns only what SetSingleInfo stored under FREESPACE; the free-space text that
        /// CollectInfo writes into the XML is not kept here, and the same holds for every property
        /// of this class.
        /// </summary>
        public string FreeSpace
        { // FreeSpace
            get
            {
                return _strFreeSpace;
            }
        } // FreeSpace

        // Private variables
        // Availability
        private string _strAvailability = "";

        // Bytes
        private string _strBytes = "";
        
        private string _strDevID = "";

        // Index
        private string _strIndex = "";

        // Interface
        private string _strInterface = "";

        // Manufacturer
        private string _strMan = "";

        // MaxSize
        private string _strMaxSize = "";

        // MediaType
        private string _strMediaType = "";

        // Model
        private string _strModel = "";

        // Name
        private string _strName = "";

        // Status
        private string _strStatus = "";

        // FreeSpace
        private string _strFreeSpace = "";

        /// <summary>
        /// Constructor
        /// </summary>
        public InventoryInfo_DiskDrive()
        { // constructor
        } // constructor

        /// <summary>
        /// Destructor
        /// </summary>
        ~InventoryInfo_DiskDrive()
        { // destructor
        } // destructor

        /// <summary>
        /// Set single propery
        /// </summary>
        /// <param name="s"> Property name (as string) </param>
        /// <param name="val"> Property value (as string) </param>
        public override void SetSingleInfo(string s, string val)
        { // SetSingleInfo
            // Upper-cased for a case-insensitive match against the enum member names; a null name
            // throws here.
            s = s.ToUpper();
            if (s == EInventoryItem_DISKDRIVE.AVAILABILITY.ToString())
                _strAvailability = val;
            // Besides the enum name, a few literal aliases are accepted; they equal the
            // upper-cased names of the BytesPerSector, InterfaceType and Size elements that
            // CollectInfo writes, so either spelling sets the same field.
            if (s == EInventoryItem_DISKDRIVE.BYTES.ToString() || s == "BYTESPERSECTOR")
                _strBytes = val;
            if (s == EInventoryItem_DISKDRIVE.DEVICEID.ToString())
                _strDevID = val;
            if (s == EInventoryItem_DISKDRIVE.INDEX.ToString())
                _strIndex = val;
            if (s == EInventoryItem_DISKDRIVE.INTERFACE.ToString() || s == "INTERFACETYPE")
                _strInterface = val;
            if (s == EInventoryItem_DISKDRIVE.MANUFACTURER.ToString())
                _strMan = val;
            // MAXSIZE and SIZE both land in _strMaxSize, so whichever is set last wins.
            if (s == EInventoryItem_DISKDRIVE.MAXSIZE.ToString() || s == "SIZE")
                _strMaxSize = val;
            if (s == EInventoryItem_DISKDRIVE.MEDIATYPE.ToString())
                _strMediaType = val;
            if (s == EInventoryItem_DISKDRIVE.MODEL.ToString())
                _strModel = val;
            if (s == EInventoryItem_DISKDRIVE.NAME.ToString())
                _strName = val;
            if (s == EInventoryItem_DISKDRIVE.STATUS.ToString())
                _strStatus = val;
            if (s == EInventoryItem_DISKDRIVE.FREESPACE.ToString())
                _strFreeSpace = val;
        } // SetSingleInfo

        /// <summary>
        /// Looks up free space for one drive by its DeviceID and writes the provider's string
        /// unchanged as a child element named by EInventoryItem_DISKDRIVE.FREESPACE.ToString(),
        /// which is "FREESPACE". DeviceID is read without a null check and outside any try block,
        /// so this call needs that property to be present.
        /// </summary>
        private static void AddFreeDiskSpace(XmlDocument xmlDoc, XmlElement colItem, ManagementObject diskDrive)
        {
            var deviceID = diskDrive["DeviceID"].ToString();
            var freeDiskspaceString = new FreeDiskSpaceProvider()
                .RetrieveFreeDiskSpaceInMb(deviceID);
            XMLHelper.XmlCreateChildTextNode(xmlDoc,
                colItem,
                EInventoryItem_DISKDRIVE.FREESPACE.ToString(),
                freeDiskspaceString);
        }

        /// <summary>
        /// Gather info
        /// </summary>
        public override XmlDocument CollectInfo()
        { // CollectInfo
            // All properties of every Win32_DiskDrive instance within the _OMS scope inherited
            // from the base class.
            ObjectQuery oQ = new ObjectQuery("select * from Win32_DiskDrive");
            ManagementObjectSearcher oS = new ManagementObjectSearcher(_OMS, oQ);
            XmlDocument doc = null;
            XmlElement rootElement = null;
            ManagementObjectCollection oC = oS.Get();

            // Zero drives returns null rather than an empty document.
            if (oC.Count > 0)
            { // if there is at least one
                doc = new XmlDocument();

                // if more than one instance, add <item> as root, elements will be created as child nodes
                if (oC.Count > 1)
                { // more than one
                    // I must add an item tag for my xml doc
                    rootElement = doc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    // Only with two or more drives; a non-null rootElement then switches every
                    // drive to an ELEMENT child with a numbered name, whereas a lone drive's item
                    // element can be the document element itself.
                    doc.AppendChild(rootElement);
                    // create attribute for the root element
                    XMLHelper.XmlSetAttribute(doc, rootElement, "name", EInventoryItem_WMIClass.DISKDRIVE.ToString());
                } // more than one

                // Number of found disk drive
                int nCount = 1;
                string strPostfix = "";

                foreach (ManagementObject mO in oC)
                { // foreach instance found
                    // If there is more than one instance of a media, add a number postfix to the name of the instances
                    XmlElement colItem;
                    if (rootElement != null)
                    { // add element
                        colItem = doc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        // The third drive gets " 3", making its name attribute "DISKDRIVE 3"; for
                        // a single drive the postfix stays empty and the name is just "DISKDRIVE".
                        strPostfix = " " + nCount.ToString();
                    } // add element
                    else
                        colItem = doc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    XMLHelper.XmlSetAttribute(doc, colItem, "name", EInventoryItem_WMIClass.DISKDRIVE.ToString() + strPostfix);

                    if (rootElement != null)
                        rootElement.AppendChild(colItem);
                    else
                        doc.AppendChild(colItem);

                    // Runs before the per-property blocks, so the FREESPACE element is each
                    // drive's first child; unlike those blocks it has no try around it, so any
                    // exception here ends the whole collection.
                    AddFreeDiskSpace(doc, colItem, mO);

                    /*
                     * Availability
                     */
                    try
                    { // Availability
                        // A null property writes no child, and the try catches only
                        // NullReferenceException, so the remaining properties of the drive are
                        // still written.
                        if (mO["Availability"] != null)
                        { // Availability
                            // This unboxing cast needs a value boxed as exactly ushort; the code
                            // is written as translated text with no label attribute.
                            ushort availability = (ushort)mO["Availability"];
                            XMLHelper.XmlCreateChildTextNode(doc, colItem,
                                "Availability",
                                WMICodeTranslator.TranslateAvailability(availability));
                        } // Availability
                    } // Availability
                    catch (NullReferenceException) { }

                    /*
                     * BytesPerSector
                     */
                    try
                    { // BytesPerSector
                        if (mO["BytesPerSector"] != null)
                        { // BytesPerSector
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "BytesPerSector",
                                mO["BytesPerSector"].ToString(),
                                "name",
                                "Bytes per sector");
                        } // BytesPerSector
                    } // BytesPerSector
                    catch (NullReferenceException) { }

                    /*
                     * DeviceID
                     */
                    try
                    { // DeviceID
                        if (mO["DeviceID"] != null)
                        { // DeviceID
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "DeviceID",
                                mO["DeviceID"].ToString(),
                                "name",
                                "Device ID");
                        } // DeviceID
                    } // DeviceID
                    catch (NullReferenceException) { }

                    /*
                     * Index
                     */
                    try
                    { // Index
                        if (mO["Index"] != null)
                        { // Index
                            XMLHelper.XmlCreateChildTextNode(doc, colItem,
                                "Index",
                                mO["Index"].ToString());
                        } // Index
                    } // Index
                    catch (NullReferenceException) { }

                    /*
                     * InterfaceType
                     */
                    try
                    { // InterfaceType
                        if (mO["InterfaceType"] != null)
                        { // InterfaceType
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "InterfaceType",
                                mO["InterfaceType"].ToString(),
                                "name",
                                "Interface type");
                        } // InterfaceType
                    } // InterfaceType
                    catch (NullReferenceException) { }

                    /*
                     * Manufacturer
                     */
                    try
                    { // Manufacturer
                        if (mO["Manufacturer"] != null)
                        { // Manufacturer
                            XMLHelper.XmlCreateChildTextNode(doc, colItem,
                                "Manufacturer",
                                mO["Manufacturer"].ToString());
                        } // Manufacturer
                    } // Manufacturer
                    catch (NullReferenceException) { }

                    /*
                     * MaxMediaSize
                     */
                    try
                    { // MaxMediaSize
                        if (mO["MaxMediaSize"] != null)
                        { // MaxMediaSize
                            int nVal;
                            // An integer parse followed by integer division truncates: 2000000
                            // gives 1953 and "1953Mb". A value beyond the int range does not
                            // parse, so its raw text is written undivided with "Mb" appended.
                            if (int.TryParse(mO["MaxMediaSize"].ToString(), out nVal))
                            {
                                nVal = nVal / 1024;
                                XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                    "MaxMediaSize",
                                    nVal.ToString() + "Mb",
                                    "name",
                                    "Maximum media size supported");
                            }
                            else
                                XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                    "MaxMediaSize",
                                    mO["MaxMediaSize"].ToString() + "Mb",
                                    "name",
                                    "Maximum media size supported");
                        } // MaxMediaSize
                    } // MaxMediaSize
                    catch (NullReferenceException) { }

                    /*
                     * MediaType
                     */
                    try
                    { // MediaType
                        if (mO["MediaType"] != null)
                        { // MediaType
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "MediaType",
                                mO["MediaType"].ToString(),
                                "name",
                                "Media type");
                        } // MediaType
                    } // MediaType
                    catch (NullReferenceException) { }

                    /*
                     * Model
                     */
                    try
                    { // Model
                        if (mO["Model"] != null)
                        { // Model
                            XMLHelper.XmlCreateChildTextNode(doc, colItem,
                                "Model",
                                mO["Model"].ToString());
                        } // Model
                    } // Model
                    catch (NullReferenceException) { }

                    /*
                     * Name
                     */
                    try
                    { // Name
                        if (mO["Name"] != null)
                        { // Name
                            XMLHelper.XmlCreateChildTextNode(doc, colItem,
                                "Name",
                                mO["Name"].ToString());
                        } // Name
                    } // Name
                    catch (NullReferenceException) { }

                    /*
                     * Size
                     */
                    try
                    { // Size
                        if (mO["Size"] != null)
                        { // Size
                            float fVal;
                            // Parsed as float and divided by 1024 twice: 1073741824 gives 1024 and
                            // "1024Mb". A float keeps only about seven significant digits, so
                            // large capacities are rounded, and text that does not parse is
                            // written as it is plus "Mb".
                            if (float.TryParse(mO["Size"].ToString(), out fVal))
                            {
                                fVal = fVal / 1024 / 1024;
                                XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                    "Size",
                                    fVal.ToString() + "Mb",
                                    "name",
                                    "Capacity");
                            }
                            else
                                XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                    "Size",
                                    mO["Size"] + "Mb",
                                    "name",
                                    "Capacity, bytes");
                        } 
                    } 
                    catch (NullReferenceException) { }

                    /*
                     * Status
                     */
                    try
                    { // Status
                        if (mO["Status"] != null)
                        { // Status
                            XMLHelper.XmlCreateChildTextNode(doc, colItem,
                                "Status",
                                mO["Status"].ToString());
                        } // Status
                    } // Status
                    catch (NullReferenceException) { }
                    // Sets the postfix number of the next drive; it is used only when there are
                    // several drives.
                    nCount++;
                } // foreach instance found
            } // if there is at least one

            // null when no drive was found, otherwise the document with one entry per drive.
            return doc;
        } // CollectInfo

    } // InventoryInfo_DiskDrive
} // InventoryDllTest
