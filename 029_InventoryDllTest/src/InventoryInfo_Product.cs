/*
 * Builds an XML inventory of installed software by reading three registry sources under
 * HKEY_LOCAL_MACHINE in a fixed order: the Installer UserData Products key, then the Uninstall key
 * through the explicit 64-bit view (only when a Wow6432Node key exists), then the Uninstall key
 * through the process's default view. Each source runs the same per-entry steps: read values,
 * substitute placeholder text for missing ones, reformat the install date, skip any
 * vendor-and-name pair already seen, then append an element under one shared root. The private
 * fields serve as scratch storage for the entry being read, so after CollectInfo they hold the
 * last entry examined. SetSingleInfo writes the same fields one key at a time.
 */
using System;
using System.Xml;
using Microsoft.Win32;
using FenviRen.Providers;
using System.Collections.Generic;

#pragma warning disable IDE1006 // Suppress "Naming rule violation" warning
namespace InventoryDllTest
{
    public class InventoryInfo_Product : InventoryInfo_Base
    {
        /// <summary>
        /// Each of the six fields holds either a value assigned through SetSingleInfo or, after
        /// CollectInfo has run, whatever the last examined registry entry produced, including
        /// placeholder text.
        /// </summary>
        private string _strInstallLocation = "";
        public string InstallLocation
        {
            get { return _strInstallLocation; }
        }

        private string _strVendor = "";
        public string Vendor
        {
            get { return _strVendor; }
        }

        private string _strName = "";
        public string Name
        {
            get { return _strName; }
        }

        private string _strVersion = "";
        public string Version
        {
            get { return _strVersion; }
        }

        private string _strUninstall = "";
        public string UninstallString
        {
            get { return _strUninstall; }
        }

        /// <summary>
        /// After CollectInfo this holds the slash-formatted date or a placeholder, not the raw
        /// registry string.
        /// </summary>
        private string _strInstallDate = "";
        public string InstallDate
        {
            get { return _strInstallDate; }
        }

        public InventoryInfo_Product()
        {
        }

        ~InventoryInfo_Product()
        {
        }

        /// <summary>
        /// Upper-cases the key and then tests it against every item name with independent ifs and
        /// no else, so "vendor", "Vendor" and "VENDOR" all set Vendor. A key that matches none of
        /// the six names is ignored and leaves the fields unchanged. val is stored exactly as
        /// given.
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            s = s.ToUpper();
            if (s == EInventoryItem_PRODUCT.INSTALLLOCATION.ToString())
                _strInstallLocation = val;
            if (s == EInventoryItem_PRODUCT.NAME.ToString())
                _strName = val;
            if (s == EInventoryItem_PRODUCT.VENDOR.ToString())
                _strVendor = val;
            if (s == EInventoryItem_PRODUCT.VERSION.ToString())
                _strVersion = val;
            if (s == EInventoryItem_PRODUCT.UNINSTALLSTRING.ToString())
                _strUninstall = val;
            if (s == EInventoryItem_PRODUCT.INSTALLDATE.ToString())
                _strInstallDate = val;
        }

        public override XmlDocument CollectInfo()
        {
            // The document is created unconditionally below, so callers receive a root element
            // even when no product qualifies.
            XmlDocument xmlReturnDoc = null;
            XmlElement xmlEleRoot = null;
            RegistryKey xk = null;
            // names collects each accepted "vendor-name" key across all three passes. A product
            // listed both in the Installer data and under Uninstall therefore appears once,
            // carrying the values from the first pass that accepted it.
            List<String> names = new List<String>();

            // This call is different depending on the operation system.
            RegistryKey wow64 = Registry.LocalMachine.OpenSubKey("Software\\Wow6432Node");
            // A readable Wow6432Node key is taken as the sign of a 64-bit system. It decides both
            // how the Installer keys are opened and whether the second Uninstall pass runs at all.
            if (wow64 != null)
            {
                xk = RegistryProvider.OpenSubKey(Registry.LocalMachine, @"Software\Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\Products", RegistryProvider.RegWow64Options.KEY_WOW64_64KEY);
            }
            else
            {
                 xk = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\Products");
            }

            xmlReturnDoc = new XmlDocument();
            // The single ITEM root is named PRODUCT, and every accepted entry from any pass
            // becomes its child.
            xmlEleRoot = xmlReturnDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
            xmlReturnDoc.AppendChild(xmlEleRoot);
            XMLHelper.XmlSetAttribute(xmlReturnDoc, xmlEleRoot, "name", EInventoryItem_WMIClass.PRODUCT.ToString());

            // i counts every subkey visited, including skipped ones, so suffixes can have gaps. If
            // only the first and third subkeys are accepted, their elements are named "PRODUCT 1"
            // and "PRODUCT 3".
            int i = 0;
            foreach (String sk in xk.GetSubKeyNames())
            {
                // The try covers the whole entry, so an exception while reading or formatting one
                // subkey discards only that product and the loop continues with the next subkey.
                try
                {
                    i++;
                    RegistryKey regKey2 = null;

                    // This call is different depending on the operation system.
                    if (wow64 != null)
                    {
                        regKey2 = RegistryProvider.OpenSubKey(Registry.LocalMachine, @"Software\Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\Products\" + sk + @"\InstallProperties", RegistryProvider.RegWow64Options.KEY_WOW64_64KEY);
                    } else
                    {
                        regKey2 = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\Products\" + sk + @"\InstallProperties");
                    }
                    // A product subkey without an InstallProperties child is skipped before any
                    // field is written.
                    if (regKey2 == null)
                        continue;

                    // Fields are overwritten in place before the name checks. An entry that is
                    // later skipped still leaves its location and vendor in the fields.
                    _strInstallLocation = (string)regKey2.GetValue("InstallLocation");
                    if (_strInstallLocation == null || _strInstallLocation == "")
                        _strInstallLocation = "No install path found";

                    _strVendor = (string)regKey2.GetValue("Publisher");
                    if (_strVendor == null || _strVendor == "")
                        _strVendor = "Unknown vendor";

                    // An entry is listed only with a non-empty DisplayName; names beginning with
                    // '{' are dropped as well.
                    _strName = (string)regKey2.GetValue("DisplayName");
                    if (_strName == null || _strName == "")
                        continue;
                    if (_strName[0] == '{')
                        continue;

                    // The version falls back from the DisplayVersion string to the Version value
                    // turned into text, and finally to placeholder text.
                    _strVersion = (string)regKey2.GetValue("DisplayVersion");
                    if (_strVersion == null || _strVersion == "")
                        _strVersion = ((int)regKey2.GetValue("Version")).ToString();
                    if (_strVersion == null || _strVersion == "")
                        _strVersion = "No version found";

                    _strUninstall = (string)regKey2.GetValue("UninstallString");
                    if (_strUninstall == null || _strUninstall == "")
                        _strUninstall = "No uninstall string found";

                    // The install date is treated as eight characters and gets a slash after the
                    // fourth and sixth: "12345678" becomes "1234/5678" and then "1234/56/78". A
                    // value shorter than six characters makes Insert throw, which drops the whole
                    // entry through the catch.
                    _strInstallDate = (string)regKey2.GetValue("InstallDate");
                    if (_strInstallDate == null || _strInstallDate == "")
                        _strInstallDate = "No install date found";
                    else
                        _strInstallDate = _strInstallDate.Insert(4, "/").Insert(7, "/");

                    // The duplicate key uses the vendor after placeholder substitution. Two
                    // vendorless products with equal names both produce "Unknown vendor-App", and
                    // only the first is kept.
                    if (names.Contains(_strVendor + "-" + _strName))
                        continue;

                    names.Add(_strVendor + "-" + _strName);

                    regKey2.Close();

                    XmlElement xmlEleReg = null;
                    string strNewName = "";

                    // xmlEleRoot was assigned before the loop, so each entry becomes an ELEMENT
                    // child named "PRODUCT " plus the counter.
                    if (xmlEleRoot != null)
                    {
                        xmlEleReg = xmlReturnDoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        strNewName = " " + i.ToString();
                    }
                    else
                    {
                        xmlEleReg = xmlReturnDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    }
                    XMLHelper.XmlSetAttribute(xmlReturnDoc, xmlEleReg, "name", EInventoryItem_WMIClass.PRODUCT.ToString() + strNewName);
                    if (xmlEleRoot != null)
                    {
                        xmlEleRoot.AppendChild(xmlEleReg);
                    }
                    else
                    {
                        xmlReturnDoc.AppendChild(xmlEleReg);
                    }
                    // Six child text nodes are written in the order location, vendor, name,
                    // version, uninstall string, install date. Their element names are the same
                    // item names that SetSingleInfo accepts.
                    XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.INSTALLLOCATION.ToString(), _strInstallLocation);
                    XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.VENDOR.ToString(), _strVendor);
                    XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.NAME.ToString(), _strName);
                    XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.VERSION.ToString(), _strVersion);
                    XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.UNINSTALLSTRING.ToString(), _strUninstall);
                    XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.INSTALLDATE.ToString(), _strInstallDate);
                }
                catch (Exception)
                {
                    // Ignore single entries
                }
            }

            // Windows 2003 stores some of its 32bit application settings in
            // a different location, so we will need to check that, if the
            // machine has a Wow6432 key
            if (wow64 != null)
            {
                // This pass reads the Uninstall key through the explicit 64-bit view. Each subkey
                // is reopened from HKEY_LOCAL_MACHINE by full path rather than relative to
                // regKeyWow6432.
                RegistryKey regKeyWow6432 = RegistryProvider.OpenSubKey(Registry.LocalMachine, @"Software\Microsoft\Windows\CurrentVersion\Uninstall\",
                    RegistryProvider.RegWow64Options.KEY_WOW64_64KEY);

                // The counter restarts at 0 for each pass, so a suffix such as "PRODUCT 2" can
                // appear once per pass in the same document.
                i = 0;
                foreach (String sk in regKeyWow6432.GetSubKeyNames())
                {
                    try
                    {
                        i++;

                        // There is no null check here. A subkey that fails to open makes the
                        // following GetValue throw, and the empty catch discards just that entry.
                        RegistryKey regKey2 = RegistryProvider.OpenSubKey(Registry.LocalMachine, 
                            @"Software\Microsoft\Windows\CurrentVersion\Uninstall\" + sk, RegistryProvider.RegWow64Options.KEY_WOW64_64KEY);

                        _strInstallLocation = (string)regKey2.GetValue("InstallLocation");
                        if (_strInstallLocation == null || _strInstallLocation == "")
                            _strInstallLocation = "no install path found";

                        _strVendor = (string)regKey2.GetValue("Publisher");
                        if (_strVendor == null || _strVendor == "")
                            _strVendor = "Unknown vendor";

                        _strName = (string)regKey2.GetValue("DisplayName");
                        if (_strName == null || _strName == "")
                            continue;
                        if (_strName[0] == '{')
                            continue;

                        // Convert.ToString yields an empty string for a missing Version value, so
                        // the chain reaches the placeholder. Placeholders in this pass and the
                        // next begin in lower case, unlike the first pass.
                        _strVersion = (string)regKey2.GetValue("DisplayVersion");
                        if (_strVersion == null || _strVersion == "")
                            _strVersion = Convert.ToString(regKey2.GetValue("Version"));
                        if (_strVersion == null || _strVersion == "")
                            _strVersion = "no version found";

                        _strUninstall = (string)regKey2.GetValue("UninstallString");
                        if (_strUninstall == null || _strUninstall == "")
                            _strUninstall = "no uninstall string found";

                        _strInstallDate = (string)regKey2.GetValue("InstallDate");
                        if (_strInstallDate == null || _strInstallDate == "")
                            _strInstallDate = "no install date found";
                        else
                            _strInstallDate = _strInstallDate.Insert(4, "/").Insert(7, "/");

                        // Pairs already accepted from the Installer pass are skipped, so the
                        // Installer data wins for products present in both.
                        if (names.Contains(_strVendor + "-" + _strName))
                            continue;

                        names.Add(_strVendor + "-" + _strName);
                        regKey2.Close();

                        XmlElement xmlEleReg = null;
                        string strNewName = "";

                        if (xmlEleRoot != null)
                        {
                            xmlEleReg = xmlReturnDoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                            strNewName = " " + i.ToString();
                        }
                        else
                        {
                            xmlEleReg = xmlReturnDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                        }
                        XMLHelper.XmlSetAttribute(xmlReturnDoc, xmlEleReg, "name", EInventoryItem_WMIClass.PRODUCT.ToString() + strNewName);
                        if (xmlEleRoot != null)
                        {
                            xmlEleRoot.AppendChild(xmlEleReg);
                        }
                        else
                        {
                            xmlReturnDoc.AppendChild(xmlEleReg);
                        }
                        XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.INSTALLLOCATION.ToString(), _strInstallLocation);
                        XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.VENDOR.ToString(), _strVendor);
                        XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.NAME.ToString(), _strName);
                        XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.VERSION.ToString(), _strVersion);
                        XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.UNINSTALLSTRING.ToString(), _strUninstall);
                        XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.INSTALLDATE.ToString(), _strInstallDate);
                    }
                    catch (Exception)
                    {
                    }
                }
            }


            // The last pass opens Uninstall through Registry.LocalMachine directly, so it sees the
            // process's default registry view rather than the forced 64-bit one. xk is reassigned
            // here and is the key closed after the loop.
            xk = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\Uninstall");
            i = 0;
            foreach (string sk in xk.GetSubKeyNames())
            {
                try
                {
                    i++;
                    RegistryKey regKey2 = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\Uninstall\" + sk);

                    _strInstallLocation = (string)regKey2.GetValue("InstallLocation");
                    if (_strInstallLocation == null || _strInstallLocation == "")
                        _strInstallLocation = "no install path found";

                    _strVendor = (string)regKey2.GetValue("Publisher");
                    if (_strVendor == null || _strVendor == "")
                        _strVendor = "Unknown vendor";

                    _strName = (string)regKey2.GetValue("DisplayName");
                    if (_strName == null || _strName == "")
                        continue;
                    if (_strName[0] == '{')
                        continue;

                    _strVersion = (string)regKey2.GetValue("DisplayVersion");
                    if (_strVersion == null || _strVersion == "")
                        _strVersion = Convert.ToString(regKey2.GetValue("Version"));
                    if (_strVersion == null || _strVersion == "")
                        _strVersion = "no version found";

                    _strUninstall = (string)regKey2.GetValue("UninstallString");
                    if (_strUninstall == null || _strUninstall == "")
                        _strUninstall = "no uninstall string found";

                    _strInstallDate = (string)regKey2.GetValue("InstallDate");
                    if (_strInstallDate == null || _strInstallDate == "")
                        _strInstallDate = "no install date found";
                    else
                        _strInstallDate = _strInstallDate.Insert(4, "/").Insert(7, "/");

                    // Because names is shared, this pass never repeats a vendor-name pair already
                    // emitted by either earlier pass.
                    if (names.Contains(_strVendor + "-" + _strName))
                        continue;

                    names.Add(_strVendor + "-" + _strName);
                    regKey2.Close();

                    XmlElement xmlEleReg = null;
                    string strNewName = "";

                    if (xmlEleRoot != null)
                    {
                        xmlEleReg = xmlReturnDoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        strNewName = " " + i.ToString();
                    }
                    else
                    {
                        xmlEleReg = xmlReturnDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    }
                    XMLHelper.XmlSetAttribute(xmlReturnDoc, xmlEleReg, "name", EInventoryItem_WMIClass.PRODUCT.ToString() + strNewName);
                    if (xmlEleRoot != null)
                    {
                        xmlEleRoot.AppendChild(xmlEleReg);
                    }
                    else
                    {
                        xmlReturnDoc.AppendChild(xmlEleReg);
                    }
                    XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.INSTALLLOCATION.ToString(), _strInstallLocation);
                    XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.VENDOR.ToString(), _strVendor);
                    XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.NAME.ToString(), _strName);
                    XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.VERSION.ToString(), _strVersion);
                    XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.UNINSTALLSTRING.ToString(), _strUninstall);
                    XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleReg, EInventoryItem_PRODUCT.INSTALLDATE.ToString(), _strInstallDate);
                }
                catch (Exception)
                {
                }
            }


            // At this point xk refers to the Uninstall key from the last pass, so that is the key
            // this Close releases.
            names.Clear();
            xk.Close();

            return xmlReturnDoc;
        }
    }
}
