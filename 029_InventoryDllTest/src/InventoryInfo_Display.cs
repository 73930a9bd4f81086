/*
 * Describes desktop monitors in one of two ways: from values set one at a time, or from a query on
 * the WMI class Win32_DesktopMonitor through System.Management. SetSingleInfo upper-cases a key
 * and stores the value in one of eleven string fields, and the read-only properties return those
 * fields unchanged. CollectInfo runs the query against the scope held in the base field _OMS. It
 * builds a new XmlDocument with one node per monitor and one child per non-null property. The two
 * paths share no state, since CollectInfo never writes the fields and SetSingleInfo never touches
 * a document, so they can be called in any order.
 */
using System;
using System.Xml;
using System.Management;

namespace InventoryDllTest
{
    public class InventoryInfo_Display : InventoryInfo_Base
    {
        /// <summary>
        /// Each property returns its backing field as last set by SetSingleInfo. If SetSingleInfo
        /// never set it, the property returns an empty string.
        /// </summary>
        public string Availability
        {
            get { return _strAvailability; }
        }
        public string DeviceID
        {
            get { return _strDevID; }
        }
        public string DisplayType
        {
            get { return _strDisplayType; }
        }
        public string Manufacturer
        {
            get { return _strMan; }
        }
        public string MonitorType
        {
            get { return _strMonType; }
        }
        public string Name
        {
            get { return _strName; }
        }
        public string PixelsX
        {
            get { return _strPixX; }
        }
        public string PixelsY
        {
            get { return _strPixY; }
        }
        public string Height
        {
            get { return _strHeight; }
        }
        public string Width
        {
            get { return _strWidth; }
        }
        public string Status
        {
            get { return _strStatus; }
        }
        /// <summary>
        /// Every field starts as an empty string, so an unset value reads as "" rather than null.
        /// SetSingleInfo still stores null if it is passed null.
        /// </summary>
        private string _strAvailability = "";
        private string _strDevID = "";
        private string _strDisplayType = "";
        private string _strMan = "";
        private string _strMonType = "";
        private string _strName = "";
        private string _strPixX = "";
        private string _strPixY = "";
        private string _strHeight = "";
        private string _strWidth = "";
        private string _strStatus = "";
        /// <summary>
        /// The constructor does no work, so a new instance has all fields empty until SetSingleInfo
        /// fills them.
        /// </summary>
        public InventoryInfo_Display() { }
        ~InventoryInfo_Display() { }
        /// <summary>
        /// Установить вручную значение одного из параметров объекта
        /// </summary>
        /// <param name="s">Идентификатор параметра</param>
        /// <param name="val">Значение параметра</param>
        public override void SetSingleInfo(string s, string val)
        {
            // The key is compared in upper case, so "screenWidth" and "SCREENWIDTH" reach the same
            // branch. A null key throws NullReferenceException here. The checks below are separate
            // ifs rather than else-ifs, so each one is tested on every call. A key that matches
            // none of them is ignored without error.
            s = s.ToUpper();
            // Enum.ToString gives the member's name, so the upper-cased key must equal that name
            // exactly.
            if (s == EInventoryItem_DISPLAY.AVAILABILITY.ToString())
            {
                _strAvailability = val;
            }
            if (s == EInventoryItem_DISPLAY.DEVICEID.ToString())
            {
                _strDevID = val;
            }
            if (s == EInventoryItem_DISPLAY.DISPLAYTYPE.ToString())
            {
                _strDisplayType = val;
            }
            // The second spelling is the element name that CollectInfo writes,
            // "MonitorManufacturer", in upper case. A value read back from that element therefore
            // lands in the same field as the enum key.
            if (s == EInventoryItem_DISPLAY.MANUFACTURER.ToString() || s == "MONITORMANUFACTURER")
            {
                _strMan = val;
            }
            if (s == EInventoryItem_DISPLAY.MONITORTYPE.ToString())
            {
                _strMonType = val;
            }
            if (s == EInventoryItem_DISPLAY.NAME.ToString())
            {
                _strName = val;
            }
            // "PixelsPerXLogicalInch" from the document maps to _strPixX in the same way.
            // PIXELSPERYLOGICALINCH, SCREENHEIGHT and SCREENWIDTH below work alike for their
            // fields.
            if (s == EInventoryItem_DISPLAY.PIXELSX.ToString() || s == "PIXELSPERXLOGICALINCH")
            {
                _strPixX = val;
            }
            if (s == EInventoryItem_DISPLAY.PIXELSY.ToString() || s == "PIXELSPERYLOGICALINCH")
            {
                _strPixY = val;
            }
            if (s == EInventoryItem_DISPLAY.HEIGHT.ToString() || s == "SCREENHEIGHT")
            {
                _strHeight = val;
            }
            if (s == EInventoryItem_DISPLAY.WIDTH.ToString() || s == "SCREENWIDTH")
            {
                _strWidth = val;
            }
            if (s == EInventoryItem_DISPLAY.STATUS.ToString())
            {
                _strStatus = val;
            }
        }
        /// <summary>
        /// Собрать и вернуть весь набор инвентарной информации об объекте
        /// </summary>
        /// <returns>Документ - передаваемый параметр</returns>
        public override XmlDocument CollectInfo()
        {
            //Формируем запрос
            ObjectQuery o = new ObjectQuery("select * from Win32_DesktopMonitor");
            // The searcher only pairs the scope with the query. The query runs when Get is called.
            ManagementObjectSearcher s = new ManagementObjectSearcher(_OMS, o);
            // This stays null if the query finds no monitors, so callers receive null rather than
            // an empty document.
            XmlDocument rValue = null;
            // This is set only when more than one monitor is found. The loop tests it to decide
            // between numbered children under a wrapper and a single top-level node.
            XmlElement parentNode = null;
            //Делаем запрос
            ManagementObjectCollection oc = s.Get();
            //Если мы нашли что-то (почти наверняка) 
            if (oc.Count > 0)
            {
                //Добавим элемент в документ
                rValue = new XmlDocument();
                //Если прибор не один - то надо добавить узел в Item
                if (oc.Count > 1)
                {
                    // An XmlDocument allows only one root element, and AppendChild throws
                    // InvalidOperationException on a second one. Two or more monitors therefore
                    // need one ITEM wrapper that holds an ELEMENT for each monitor.
                    parentNode = rValue.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    rValue.AppendChild(parentNode);
                    XMLHelper.XmlSetAttribute(rValue, parentNode, "name", EInventoryItem_WMIClass.DISPLAY.ToString());
                }
                // This one-based counter feeds only the name suffix. With three monitors, the
                // children are named "DISPLAY 1", "DISPLAY 2" and "DISPLAY 3".
                int i = 1;
                // The suffix stays empty for a single monitor, so its ITEM node is named just
                // DISPLAY with no number.
                string uniqName = "";
                foreach (ManagementObject mo in oc)
                {
                    XmlElement thisNode = null;
                    //Для каждого прибора создадим свой элемент
                    if (parentNode != null)
                    {
                        thisNode = rValue.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        // The leading space separates the class name from the index, giving for
                        // example "DISPLAY 2" for the second monitor.
                        uniqName = " " + i.ToString();
                    }
                    else
                    {
                        // With one monitor, its own node is the document root, so there is no
                        // wrapper level to walk through.
                        thisNode = rValue.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    }
                    XMLHelper.XmlSetAttribute(rValue, thisNode, "name", EInventoryItem_WMIClass.DISPLAY.ToString() + uniqName);
                    //Добавляем его
                    if (parentNode != null)
                    {
                        parentNode.AppendChild(thisNode);
                    }
                    else
                    {
                        rValue.AppendChild(thisNode);
                    }
                    //Вырианты параметра
                    try
                    {
                        // Each property has its own try block, so a NullReferenceException skips
                        // only that property. Any other exception type still leaves CollectInfo,
                        // and then no document is returned.
                        if (mo["Availability"] != null)
                        {
                            // Unboxing succeeds only if the boxed value is exactly UInt16. The
                            // element stores the text returned by
                            // WMICodeTranslator.TranslateAvailability, not the raw code.
                            UInt16 value = ((UInt16)mo["Availability"]);
                            XMLHelper.XmlCreateChildTextNode(rValue, thisNode, "Availability", WMICodeTranslator.TranslateAvailability(value));
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    //Параметр
                    try
                    {
                        // A null property is skipped, so a missing value produces no element at
                        // all rather than an empty one. Readers of the document must treat every
                        // child as optional.
                        if (mo["DeviceID"] != null)
                        {
                            // The text is the value's ToString. The "name" argument passes a
                            // readable label alongside it.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(rValue, thisNode, "DeviceID", mo["DeviceID"].ToString(), "name", "Device ID");
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    //Параметр
                    try
                    {
                        if (mo["DisplayType"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(rValue, thisNode, "DisplayType", mo["DisplayType"].ToString(), "name", "Display type");
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    //Параметр
                    try
                    {
                        if (mo["MonitorManufacturer"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(rValue, thisNode, "MonitorManufacturer", mo["MonitorManufacturer"].ToString(), "name", "Manufacturer");
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    //Параметр
                    try
                    {
                        if (mo["MonitorType"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(rValue, thisNode, "MonitorType", mo["MonitorType"].ToString(), "name", "Monitor type");
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    //Параметр
                    try
                    {
                        if (mo["Name"] != null)
                        {
                            // Name is written without a label argument, unlike most of the other
                            // properties.
                            XMLHelper.XmlCreateChildTextNode(rValue, thisNode, "Name", mo["Name"].ToString());
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    //Параметр
                    try
                    {
                        if (mo["PixelsPerXLogicalInch"] != null)
                        {
                            // The raw number is written through ToString with no conversion or
                            // units added.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(rValue, thisNode, "PixelsPerXLogicalInch", mo["PixelsPerXLogicalInch"].ToString(), "name", "Resolution along the X axis, pixels per inch");
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    //Параметр
                    try
                    {
                        if (mo["PixelsPerYLogicalInch"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(rValue, thisNode, "PixelsPerYLogicalInch", mo["PixelsPerYLogicalInch"].ToString(), "name", "Resolution along the Y axis, pixels per inch");
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    //Параметр
                    try
                    {
                        if (mo["ScreenHeight"] != null)
                        {
                            // Height and width are written as the query reports them, independent
                            // of the pixels-per-inch values above.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(rValue, thisNode, "ScreenHeight", mo["ScreenHeight"].ToString(), "name", "Logical height of the display, pixels");
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    //Параметр
                    try
                    {
                        if (mo["ScreenWidth"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(rValue, thisNode, "ScreenWidth", mo["ScreenWidth"].ToString(), "name", "Logical width of the display, pixels");
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    //Параметр
                    try
                    {
                        if (mo["Status"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(rValue, thisNode, "Status", mo["Status"].ToString());
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    // The counter advances only after this monitor's node is complete, so the next
                    // monitor gets the next suffix.
                    i++;
                }
            }
            // This is null when nothing was found. Otherwise it is a document created by this
            // call, so repeated calls never accumulate nodes.
            return rValue;
        }
    }
}
