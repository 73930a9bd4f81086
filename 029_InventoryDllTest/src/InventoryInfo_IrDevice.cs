/*
 * Describes infrared devices, either from values set one at a time or from a query on the WMI
 * class Win32_InfraredDevice. SetSingleInfo upper-cases a key, matches it against
 * EInventoryItem_IRDEVICE member names and fills one of five string fields that the properties
 * return. CollectInfo queries through the scope in the base field _OMS and returns a new
 * XmlDocument, or null when no device is found. One device becomes the root ITEM, and several
 * become numbered ELEMENT children of an ITEM named IRDEVICE.
 */
using System;
using System.Xml;
using System.Management;

namespace InventoryDllTest
{
    public class InventoryInfo_IrDevice : InventoryInfo_Base
    {
        /// <summary>
        /// The properties return the stored fields and are empty strings until SetSingleInfo sets
        /// them.
        /// </summary>
        public string Availability
        {
            get { return _strAvailability; }
        }
        public string DeviceID
        {
            get { return _strDevID; }
        }
        public string Manufacturer
        {
            get { return _strMan; }
        }
        public string Name
        {
            get { return _strName; }
        }
        public string Status
        {
            get { return _strStatus; }
        }
        /// <summary>
        /// The five fields start empty, and only SetSingleInfo changes them.
        /// </summary>
        private string _strAvailability = "";
        private string _strDevID = "";
        private string _strMan = "";
        private string _strName = "";
        private string _strStatus = "";
        public InventoryInfo_IrDevice() { }
        ~InventoryInfo_IrDevice() { }
        /// <summary>
        /// Установить вручную значение одного из параметров объекта
        /// </summary>
        /// <param name="s">Идентификатор параметра</param>
        /// <param name="val">Значение параметра</param>
        public override void SetSingleInfo(string s, string val)
        {
            // The key is matched in upper case, so "manufacturer" reaches _strMan. A null key
            // throws NullReferenceException, and an unknown key is silently ignored.
            s = s.ToUpper();
            if (s == EInventoryItem_IRDEVICE.AVAILABILITY.ToString())
            {
                _strAvailability = val;
            }
            if (s == EInventoryItem_IRDEVICE.DEVICEID.ToString())
            {
                _strDevID = val;
            }
            if (s == EInventoryItem_IRDEVICE.MANUFACTURER.ToString())
            {
                _strMan = val;
            }
            if (s == EInventoryItem_IRDEVICE.NAME.ToString())
            {
                _strName = val;
            }
            if (s == EInventoryItem_IRDEVICE.STATUS.ToString())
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
            ObjectQuery o = new ObjectQuery("select * from Win32_InfraredDevice");
            // The searcher pairs the scope with the query. Get runs it.
            ManagementObjectSearcher s = new ManagementObjectSearcher(_OMS, o);
            // This stays null when no infrared devices are found, and that null is returned.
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
                    // More than one device needs a single ITEM root, because a document holds only
                    // one root element.
                    parentNode = rValue.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    rValue.AppendChild(parentNode);
                    XMLHelper.XmlSetAttribute(rValue, parentNode, "name", EInventoryItem_WMIClass.IRDEVICE.ToString());
                }
                int i = 1;
                // The suffix stays empty for a lone device. With two devices, the names become
                // "IRDEVICE 1" and "IRDEVICE 2".
                string uniqName = "";
                foreach (ManagementObject mo in oc)
                {
                    XmlElement thisNode = null;
                    //Для каждого прибора создадим свой элемент
                    if (parentNode != null)
                    {
                        thisNode = rValue.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        // A space and the one-based index are appended only in the wrapped case.
                        uniqName = " " + i.ToString();
                    }
                    else
                    {
                        thisNode = rValue.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    }
                    XMLHelper.XmlSetAttribute(rValue, thisNode, "name", EInventoryItem_WMIClass.IRDEVICE.ToString() + uniqName);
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
                        // Only NullReferenceException is caught here. Other exceptions, including
                        // an InvalidCastException from the unboxing below, end CollectInfo.
                        if (mo["Availability"] != null)
                        {
                            UInt16 value = ((UInt16)mo["Availability"]);
                            // The translated availability text is written instead of the numeric
                            // code.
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
                        if (mo["Manufacturer"] != null)
                        {
                            // Manufacturer is written as plain text without a label argument. If
                            // the property is null, the element is omitted.
                            XMLHelper.XmlCreateChildTextNode(rValue, thisNode, "Manufacturer", mo["Manufacturer"].ToString());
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
                        if (mo["Status"] != null)
                        {
                            // Status is copied through ToString as the query reports it.
                            XMLHelper.XmlCreateChildTextNode(rValue, thisNode, "Status", mo["Status"].ToString());
                        }
                    }
                    catch (NullReferenceException ex)
                    {
                    }
                    // The counter advances after each device's node is finished.
                    i++;
                }
            }
            // Each call returns a new document, or null if no infrared device was found.
            return rValue;
        }
    }
}
