/*
 * Reads firewall products from the WMI Security Center search and logs how many were found.
 */
using System;
using System.Collections.Generic;
using SecurityCenterReader.SecurityCenterWmi;
using SecurityCenterReader.Xml;
namespace SecurityCenterReader.Utils
{
    public class FirewallInfoReader
        : IProductInfoReader
    {
        public IList<ProductInfoWMISecurityNamespaceBase> ReadInfo(
            Data securityCenterResult, IWMISecurityCenterSearch securityCenterWMISearch)
        {
            // Of the three product readers here, only this one also writes the general "Running
            // Security Checks..." entry, before its own heading.
            LogFunctions.AddLogEntry(securityCenterResult, "Running Security Checks...");
            var infoStart = string.Format("{0}Checking Firewall Status by WMI", Environment.NewLine);
            LogFunctions.AddLogEntry(securityCenterResult, infoStart);
            IList<ProductInfoWMISecurityNamespaceBase> wmiProducts =
                securityCenterWMISearch.GetProductsInfo(securityCenterResult, WMIProductEnum.FirewallProduct);

            // With WMISecurityCenterSearch a failed query yields an empty list rather than null,
            // so Count is read directly.
            infoStart = string.Format("{0} Firewall products found by WMI", wmiProducts.Count);
            LogFunctions.AddLogEntry(securityCenterResult, infoStart);
            return wmiProducts;
        }
    }
}
