/*
 * Reads antivirus products from the WMI Security Center search and adds a log entry before the
 * query and another giving the count after it.
 */
using System;
using System.Collections.Generic;
using SecurityCenterReader.SecurityCenterWmi;
using SecurityCenterReader.Xml;
namespace SecurityCenterReader.Utils
{
    public class AntivirusInfoReader
        : IProductInfoReader
    {
        public IList<ProductInfoWMISecurityNamespaceBase> ReadInfo(
            Data securityCenterResult, IWMISecurityCenterSearch securityCenterWMISearch)
        {
            var infoStart = string.Format("{0}Checking AntiVirus Status by WMI", Environment.NewLine);
            LogFunctions.AddLogEntry(securityCenterResult, infoStart);
            // The namespace is chosen by OS major version: SecurityCenter2 above 5, SecurityCenter
            // otherwise, which also decides which product subclass is built.
            IList<ProductInfoWMISecurityNamespaceBase> wmiProducts =
                securityCenterWMISearch.GetProductsInfo(securityCenterResult, WMIProductEnum.AntiVirusProduct);

            infoStart = string.Format("{0} AntiVirus products found by WMI", wmiProducts.Count);
            LogFunctions.AddLogEntry(securityCenterResult, infoStart);
            return wmiProducts;
        }
    }
}
