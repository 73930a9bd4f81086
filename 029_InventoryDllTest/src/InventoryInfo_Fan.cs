/*
 * Describes cooling fans, either from values set one at a time or from a query on the WMI class
 * Win32_Fan. SetSingleInfo upper-cases the key, matches it against EInventoryItem_FAN member names
 * and fills one of seven string fields that the properties return. CollectInfo queries through the
 * scope in the base field _OMS and returns a new XmlDocument, or null when no fan is found. A
 * single fan becomes the root ITEM. Several fans become ELEMENT children, numbered from 1, of a
 * wrapping ITEM named FAN.
 */
using System;
using System.Xml;
using System.Management;

namespace InventoryDllTest
{
    public class InventoryInfo_Fan : InventoryInfo_Base
    {
        /// <summary>
        /// Cooling and the other properties only read fields. The fields change solely through
        /// SetSingleInfo.
        /// </summary>
        public string Cooling
        {
            get { return _strCooling; }
        }
        public string Availability
        {
            get { return _strAvailability; }
        }
        public string DeviceID
        {
            get { return _strDevID; }
        }
        public string Name
        {
            get { return _strName; }
        }
        public string PNPDeviceID
        {
            get { return _strPNPDevID; }
        }
        public string Status
        {
            get { return _strStatus; }
        }
        public string VariableSpeed
        {
            get { return _strVarSpeed; }
        }
        /// <summary>
        /// All seven fields start as empty strings. CollectInfo never assigns them and reports its
        /// results only in the document it returns.
        /// </summary>
        private string _strCooling = "";
        private string _strAvailability = "";
        private string _strDevID = "";
        private string _strName = "";
        private string _strPNPDevID = "";
        private string _strStatus = "";
        private string _strVarSpeed = "";
        /// <summary>
        /// The constructor does no work, so fields stay empty until SetSingleInfo is called.
        /// </summary>
        public InventoryInfo_Fan() { }
        ~InventoryInfo_Fan() { }
        /// <summary>
        /// Установить вручную значение одного из параметров объекта
        /// </summary>
        /// <param name="s">Идентификатор параметра</param>
        /// <param name="val">Значение параметра</param>
        public override void SetSingleInfo(string s, string val)
        {
            // The key is compared in upper case, so "status" and "Status" both reach _strStatus. A
            // null key throws NullReferenceException here, and a key that matches no branch
            // changes nothing.
            s = s.ToUpper();
            // These are plain ifs tested one after another on every call, each comparing against
            // an enum member's name.
            if (s == EInventoryItem_FAN.COOLING.ToString())
            {
                _strCooling = val;
            }
            if (s == EInventoryItem_FAN.AVAILABILITY.ToString())
            {
                _strAvailability = val;
            }
            if (s == EInventoryItem_FAN.DEVICEID.ToString())
            {
                _strDevID = val;
            }
            if (s == EInventoryItem_FAN.NAME.ToString())
            {
                _strName = val;
            }
            if (s == EInventoryItem_FAN.PNPDEVICEID.ToString())
            {
                _strPNPDevID = val;
            }
            if (s == EInventoryItem_FAN.STATUS.ToString())
            {
                _strStatus = val;
            }
            if (s == EInventoryItem_FAN.VARSPEED.ToString())
            {
                _strVarSpeed = val;
            }
        }
        /// <summary>
        /// Собрать и вернуть весь набор инвентарной информации об объекте
        /// </summary>
        /// <returns>Документ - передаваемый параметр</returns>
        public override XmlDocument CollectInfo()
        {
            //Формируем запрос
            ObjectQuery o = new ObjectQuery("select * from Win32_Fan");
            // Creating the searcher runs nothing. Get below executes the query against the scope.
            ManagementObjectSearcher s = new ManagementObjectSearcher(_OMS, o);
            // This stays null when no fan instances come back, and that null is what the method
            // returns.
            XmlDocument rValue = null;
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
                    // With two or more fans, one ITEM root named FAN wraps them all, because a
                    // document may hold only one root element.
                    parentNode = rValue.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    rValue.AppendChild(parentNode);
                    XMLHelper.XmlSetAttribute(rValue, parentNode, "name", EInventoryItem_WMIClass.FAN.ToString());
                }
                int i = 1;
                // The suffix stays empty for a single fan. With two fans, the children are named
                // "FAN 1" and "FAN 2".
                string uniqName = "";
                foreach (ManagementObject mo in oc)
                {
                    XmlElement thisNode = null;
                    //Для каждого прибора создадим свой элемент
                    if (parentNode != null)
                    {
                        thisNode = rValue.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        uniqName = " " + i.ToString();
                    }
                    else
                    {
                        // A lone fan's node is created as ITEM and appended directly to the
                        // document as its root.
                        thisNode = rValue.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    }
                    XMLHelper.XmlSetAttribute(rValue, thisNode, "name", EInventoryItem_WMIClass.FAN.ToString() + uniqName);
                    //Добавляем его
                    if (parentNode != null)
                    {
                        parentNode.AppendChild(thisNode);
                    }
                    else
                    {
                        rValue.AppendChild(thisNode);
                    }
                    //Параметр
                    try
                    {
                        // The value is written with ToString as the query returns it, together
                        // with a readable label argument. If the property is null, no element is
                        // written.
                        if (mo["ActiveCooling"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(rValue, thisNode, "ActiveCooling", mo["ActiveCooling"].ToString(), "name", "Device provides active cooling");
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    //Вырианты параметра
                    try
                    {
                        // Each block catches only NullReferenceException. An InvalidCastException
                        // from the unboxing below, or any other exception, ends CollectInfo
                        // without a result.
                        if (mo["Availability"] != null)
                        {
                            UInt16 value = ((UInt16)mo["Availability"]);
                            // The element holds the text from
                            // WMICodeTranslator.TranslateAvailability, not the numeric code.
                            XMLHelper.XmlCreateChildTextNode(rValue, thisNode, "Availability", WMICodeTranslator.TranslateAvailability(value));
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    //Параметр
                    try
                    {
                        if (mo["DeviceID"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(rValue, thisNode, "DeviceID", mo["DeviceID"].ToString(), "name", "Device ID");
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
                            XMLHelper.XmlCreateChildTextNode(rValue, thisNode, "Name", mo["Name"].ToString());
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    //Параметр
                    try
                    {
                        if (mo["PNPDeviceID"] != null)
                        {
                            // The Plug and Play identifier is kept as the string the query
                            // returns.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(rValue, thisNode, "PNPDeviceID", mo["PNPDeviceID"].ToString(), "name", "Windows Plug and Play device identifier");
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
                    //Параметр
                    try
                    {
                        if (mo["VariableSpeed"] != null)
                        {
                            // The text is whatever ToString produces for the boxed value.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(rValue, thisNode, "VariableSpeed", mo["VariableSpeed"].ToString(), "name", "Fan supports variable speeds");
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    // The counter advances after this fan's node is finished, so the next ELEMENT
                    // gets the next number.
                    i++;
                }
            }
            // Each call returns a new document, or null if the query found no fan.
            return rValue;
        }
    }
}
