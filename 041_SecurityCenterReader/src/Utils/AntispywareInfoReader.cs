/*
 * Reads antispyware products from the WMI Security Center search and writes log entries to
 * securityCenterResult before and after the query.
 */
using System;
using System.Collections.Generic;
using SecurityCenterReader.SecurityCenterWmi;
using SecurityCenterReader.Xml;
namespace SecurityCenterReader.Utils
{
    public class AntispywareInfoReader
        : IProductInfoReader
    {
        public IList<ProductInfoWMISecurityNamespaceBase> ReadInfo(
            Data securityCenterResult, IWMISecurityCenterSearch securityCenterWMISearch)
        {
            var infoStart = string.Format("{0}Checking AntiSpyWare Status by WMI", Environment.NewLine);
            LogFunctions.AddLogEntry(securityCenterResult, infoStart);
            // WMISecurityCenterSearch builds an empty list rather than null when the query fails,
            // so reading Count below does not meet a null.
            IList<ProductInfoWMISecurityNamespaceBase> wmiProducts =
                securityCenterWMISearch.GetProductsInfo(securityCenterResult, WMIProductEnum.AntiSpywareProduct);

            infoStart = string.Format("{0} AntiSpyWare products found by WMI", wmiProducts.Count);
            LogFunctions.AddLogEntry(securityCenterResult, infoStart);
            return wmiProducts;
        }
    }
}
