/*
 * Reads an XML configuration of products and turns a product's display name into the categories
 * that product declares. GetSoftwareCategories matches a name against each Product's
 * IsInstalled/DisplayName pattern and returns the Interfaces/Interface texts of the first product
 * that matches. ParseSoftwareCategories then maps those texts onto WMIProductEnum flags of a
 * product info object. The document is loaded once in the constructor and read by every later
 * call.
 */
using SecurityCenterReader.Extensions;
using SecurityCenterReader.SecurityCenterWmi;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml;

namespace SecurityCenterReader.Xml
{
    public class AdditionalApplicationsConfigurationReader
    {
        private XmlDocument doc;

        /// <summary>
        /// Throws InvalidOperationException when the path is blank or names no existing file, so
        /// later lookups can rely on a loaded document. Setting XmlResolver to null stops Load from
        /// fetching external DTDs or entities.
        /// </summary>
        public AdditionalApplicationsConfigurationReader(string configurationFile)
        {
            if (configurationFile.IsNullOrWhiteSpace() || !File.Exists(configurationFile))
            {
                throw new InvalidOperationException(
                    string.Format("Could not open file '{0}'", configurationFile));
            }

            doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.Load(configurationFile);
        }

        public IList<string> GetSoftwareCategories(string identity)
        {
            var categoriesList = new List<string>(); 
            // The absolute path needs a Products root element; without one this throws even for a
            // blank identity, because this check runs first.
            XmlNode productsList = doc.DocumentElement.SelectSingleNode("/Products");
            if (productsList == null)
            {
                throw new InvalidOperationException("Could not get product list");
            }

            if (identity.IsNullOrWhiteSpace())
            {
                return categoriesList;
            }

            XmlNodeList nameNodeList = productsList.SelectNodes("Product");
            if (nameNodeList == null)
            {
                return categoriesList;
            }

            foreach (XmlNode productItem in nameNodeList)
            {
                XmlNode isInstalledNode = productItem.SelectSingleNode("IsInstalled/DisplayName");
                if (isInstalledNode == null)
                {
                    continue;
                }

                string pattern = productItem.SelectSingleNode("IsInstalled/DisplayName").InnerText;
                if (pattern.IsNullOrWhiteSpace())
                {
                    continue;
                }

                // DisplayName is a case-insensitive regular expression, not a literal, and needs
                // to match only part of identity, so "defender" matches "Windows Defender".
                Regex regEx = new Regex(pattern, RegexOptions.IgnoreCase);
                if (regEx.Match(identity).Success)
                {
                    XmlNodeList categoriesNodes = productItem.SelectNodes("Interfaces/Interface");
                    if (categoriesNodes == null)
                    {
                        break;
                    }

                    foreach (XmlNode interfaceNode in categoriesNodes)
                    {
                        categoriesList.Add(interfaceNode.InnerText);
                    }

                    // Found product to be read from static list from config file
                    // No need to check more 
                    break;
                }
            }

            return categoriesList;
        }

        public static void ParseSoftwareCategories(
            Data securityCenterResult,
            ProductInfoWMISecurityNamespaceBase productInfo, IList<string> categories)
        {
            if (categories == null)
            {
                return;
            }

            foreach (var category in categories)
            {
                string productType = string.Empty;
                // Only the exact, case-sensitive names IAntivirus, IAntispyware and IFirewall are
                // mapped; any other text leaves productType empty and is skipped.
                switch (category)
                {
                    case "IAntivirus":
                        productType = "AntiVirusProduct";
                        break;
                    case "IAntispyware":
                        productType = "AntiSpywareProduct";
                        break;
                    case "IFirewall":
                        productType = "FirewallProduct";
                        break;
                }

                try
                {
                    if (string.Empty == productType)
                    {
                        continue;
                    }

                    var type = (WMIProductEnum)Enum.Parse(typeof(WMIProductEnum), productType, true);
                    // Flags accumulate with OR: [IAntivirus, IFirewall] gives 0x0002 | 0x0001 =
                    // 0x0003, and a repeated category changes nothing.
                    productInfo.ProductType |= type;
                }
                catch (InvalidOperationException ioe)
                {
                    string message = string.Format(
                        "Trying to add a software category that is not recognized {0}, {1}", productType, ioe);
                    LogFunctions.AddErrorsMessage(securityCenterResult, message);
                }
            }
        }
    }
}
