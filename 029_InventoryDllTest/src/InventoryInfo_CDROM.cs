/*
 * Reads every Win32_CDROMDrive instance through WMI and turns it into an XmlDocument, and
 * separately keeps string copies of the same drive fields that callers set by name. CollectInfo
 * and SetSingleInfo share no state: CollectInfo only builds and returns XML, and the private
 * fields behind the read-only properties change only through SetSingleInfo. With one drive the
 * document element is a single item element; with several, an item root holds one element child
 * per drive, numbered in its name attribute. A null property is left out of the XML, and each
 * property is read in its own try block, so one failure does not stop the next.
 */
using System;
using System.Management;
using System.Xml;

namespace InventoryDllTest
{
    /// <summary>
    /// Collect info about CDROM drive using WMI
    /// </summary>
    public class InventoryInfo_CDROM : InventoryInfo_Base
    { // InventoryInfo_CDROM

        // Public properties
        public string Availability
        { // Availability
            get
            {
                // Returns what SetSingleInfo last stored under AVAILABILITY, or "" if nothing was
                // stored; as with every property in this class, CollectInfo never assigns the
                // backing field, so reading it after CollectInfo still gives "" unless
                // SetSingleInfo ran.
                return _strAvailability;
            }
        } // Availability

        public string DeviceID
        { // DeviceID
            get
            {
                return _strID;
            }
        } // DeviceID

        public string Drive
        { // Drive
            get
            {
                return _strDrive;
            }
        } // Drive

        public string DriveIntegrity
        { // DriveIntegrity
            get
            {
                return _strDriveInteg;
            }
        } // DriveIntegrity

        public string Manufacturer
        { // Manufacturer
            get
            {
                return _strMan;
            }
        } // Manufacturer

        // MaxMediaSize
        public string MaxMediaSize
        { // MaxMediaSize
            get
            {
                return _strMaxMedSize;
            }
        } // MaxMediaSize

        // MediaType
        public string MediaType
        { // MediaType
            get
            {
                return _strMediaType;
            }
        } // MediaType

        // Name
        public string Name
        { // Name
            get
            {
                return _strName;
            }
        } // Name

        // Size
        public string Size
        { // Size
            get
            {
                return _strSize;
            }
        } // Size

        // Status
        public string Status
        { // Status
            get
            {
                return _strStatus;
            }
        } // Status

        // Private variables

        // Availability
        private string _strAvailability = "";

        // ID
        private string _strID = "";

        // Drive info
        private string _strDrive = "";

        // DriveIntegrity info
        private string _strDriveInteg = "";

        // Manufacturer
        private string _strMan = "";

        // MaxMediaSize
        private string _strMaxMedSize = "";

        // MediaType
        private string _strMediaType = "";

        // Name
        private string _strName = "";

        // Size
        private string _strSize = "";

        // Status
        private string _strStatus = "";

        /// <summary>
        /// Constructor
        /// </summary>
        public InventoryInfo_CDROM()
        { // constructor
        } // constructor

        /// <summary>
        /// Destructor
        /// </summary>
        ~InventoryInfo_CDROM()
        { // destructor
        } // destructor

        /// <summary>
        /// Set single propery
        /// </summary>
        /// <param name="s"> Property name (as string) </param>
        /// <param name="val"> Property value (as string) </param>
        public override void SetSingleInfo(string s, string val)
        { // SetSingleInfo
            // Upper-casing makes the match case-insensitive against the enum member names, which
            // ToString returns exactly as declared, so "deviceid" and "DeviceId" both match
            // DEVICEID; a null name throws NullReferenceException here before any field changes.
            s = s.ToUpper();
            // These are separate if statements, not else-if, so every comparison is evaluated; a
            // name that matches none of them changes nothing, and a repeated name overwrites the
            // earlier value.
            if (s == EInventoryItem_CDROM.AVAILABILITY.ToString())
                _strAvailability = val;
            if (s == EInventoryItem_CDROM.DEVICEID.ToString())
                _strID = val;
            if (s == EInventoryItem_CDROM.DRIVE.ToString())
                _strDrive = val;
            if (s == EInventoryItem_CDROM.DRIVEINTEGRITY.ToString())
                _strDriveInteg = val;
            if (s == EInventoryItem_CDROM.MANUFACTURER.ToString())
                _strMan = val;
            if (s == EInventoryItem_CDROM.MAXMEDIASIZE.ToString())
                _strMaxMedSize = val;
            if (s == EInventoryItem_CDROM.MEDIATYPE.ToString())
                _strMediaType = val;
            if (s == EInventoryItem_CDROM.NAME.ToString())
                _strName = val;
            if (s == EInventoryItem_CDROM.SIZE.ToString())
                _strSize = val;
            if (s == EInventoryItem_CDROM.STATUS.ToString())
                _strStatus = val;
        } // SetSingleInfo

        /// <summary>
        /// Gather info
        /// </summary>
        public override XmlDocument CollectInfo()
        { // CollectInfo
            // The query runs against _OMS, a scope inherited from InventoryInfo_Base, and asks for
            // all properties of every CD-ROM drive instance.
            ObjectQuery oQ = new ObjectQuery("select * from Win32_CDROMDrive");
            ManagementObjectSearcher oS = new ManagementObjectSearcher(_OMS, oQ);
            XmlDocument doc = null;
            XmlElement rootElement = null;
            // Get executes the query; the result is counted below and then enumerated once per
            // drive.
            ManagementObjectCollection oC = oS.Get();

            // With no drive found the method builds nothing and returns null, not an empty
            // document, so callers must handle null.
            if (oC.Count > 0)
            { // if there is at least one
                // The document is created only once at least one drive exists, which is what makes
                // the null return above possible.
                doc = new XmlDocument();

                // if more than one instance, add <item> as root, elements will be created as child nodes
                if (oC.Count > 1)
                { // more than one
                    // I must add an item tag for my xml doc
                    rootElement = doc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    // rootElement is set only when there are two or more drives, and whether it is
                    // null later decides each drive's element name, its numeric postfix and
                    // whether the drive hangs under this root or becomes the document element
                    // itself.
                    doc.AppendChild(rootElement);
                    // create attribute for the root element
                    XMLHelper.XmlSetAttribute(doc, rootElement, "name", EInventoryItem_WMIClass.CDROM.ToString());
                } // more than one

                // Number of found instance
                int nCount = 1;
                // Stays empty for a single drive, so its name attribute is just "CDROM"; with
                // several drives it is rebuilt on every pass from nCount.
                string strPostfix = "";

                foreach (ManagementObject mO in oC)
                { // foreach instance found
                    XmlElement colItem = null;
                    // If there is more than one instance of a media, add a number postfix to the name of the instances
                    if (rootElement != null)
                    { // add element
                        colItem = doc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        // For the second of three drives this gives " 2", so that element's name
                        // attribute becomes "CDROM 2".
                        strPostfix = " " + nCount.ToString();
                    } // add element
                    else
                        colItem = doc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    XMLHelper.XmlSetAttribute(doc, colItem, "name", EInventoryItem_WMIClass.CDROM.ToString() + strPostfix);

                    // A single drive's item element becomes the document element; an XmlDocument
                    // accepts only one document element, which is why several drives need the
                    // shared root.
                    if (rootElement != null)
                        rootElement.AppendChild(colItem);
                    else
                        doc.AppendChild(colItem);

                    /*
                     * Availability
                     */
                    try
                    { // Availability
                        // Every property below follows the same pattern: a null value writes no
                        // child at all, and the surrounding try catches only
                        // NullReferenceException, so the next property is still read.
                        if (mO["Availability"] != null)
                        { // Availability
                            // This is an unboxing cast, so it succeeds only when the WMI value is
                            // boxed as exactly ushort; the numeric code is then turned into text
                            // by WMICodeTranslator and written without a label attribute.
                            ushort availability = (ushort)mO["Availability"];
                            XMLHelper.XmlCreateChildTextNode(doc, colItem,
                                "Availability",
                                WMICodeTranslator.TranslateAvailability(availability));
                        } // Availability
                    } // Availability
                    catch (NullReferenceException) { }

                    /*
                     * DeviceID
                     */
                    try
                    { // DeviceID
                        if (mO["DeviceID"] != null)
                        { // DeviceID
                            // The WithAttribute variant writes the same child text node plus a
                            // name attribute that holds a readable label, here "Device ID".
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem, 
                                "DeviceID",
                                mO["DeviceID"].ToString(),
                                "name",
                                "Device ID");
                        } // DeviceID
                    } // DeviceID
                    catch (NullReferenceException) { }

                    /*
                     * Drive
                     */
                    try
                    { // Drive
                        if (mO["Drive"] != null)
                        { // Drive
                            XMLHelper.XmlCreateChildTextNode(doc, colItem,
                                "Drive",
                                mO["Drive"].ToString());
                        } // Drive
                    } // Drive
                    catch (NullReferenceException) { }

                    /*
                     * DriveIntegrity
                     */
                    try
                    { // DriveIntegrity
                        if (mO["DriveIntegrity"] != null)
                        { // DriveIntegrity
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "DriveIntegrity",
                                mO["DriveIntegrity"].ToString(),
                                "name",
                                "Files can be accurately read from the CD device");
                        } // DriveIntegrity
                    } // DriveIntegrity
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
                            float fVal;
                            // Parsing works on the value's string form; on success it is divided
                            // once by 1024 and suffixed "Mb", so 1048576 becomes "1024Mb", while
                            // text that does not parse is written unchanged with no suffix.
                            if (float.TryParse(mO["MaxMediaSize"].ToString(), out fVal))
                            {
                                fVal = fVal / 1024;
                                XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                    "MaxMediaSize",
                                    fVal.ToString() + "Mb",
                                    "name",
                                    "Maximum media size supported");
                            }
                            else
                                XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                    "MaxMediaSize",
                                    mO["MaxMediaSize"].ToString(),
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
                            // Unlike MaxMediaSize, Size is divided by 1024 twice: 734003200
                            // becomes 700, written as "700Mb"; a float keeps only about seven
                            // significant digits, so large values are rounded before formatting,
                            // and unparsable text is written as it is.
                            if (float.TryParse(mO["Size"].ToString(), out fVal))
                            {
                                fVal = fVal / 1024 / 1024;
                                XMLHelper.XmlCreateChildTextNode(doc, colItem,
                                    "Size",
                                    fVal.ToString() + "Mb");
                            }
                            else
                                XMLHelper.XmlCreateChildTextNode(doc, colItem,
                                    "Size",
                                    mO["Size"].ToString());
                        } // Size
                    } // Size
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
                    // Incremented after every drive so the next postfix is one higher; the count
                    // shows up in names only when rootElement exists.
                    nCount++;
                } // foreach instance found
            } // if there is at least one

            // null when the query found no drive, otherwise the document with one item or element
            // per drive.
            return doc;
        } // CollectInfo

    } // InventoryInfo_CDROM
} // InventoryDllTest
