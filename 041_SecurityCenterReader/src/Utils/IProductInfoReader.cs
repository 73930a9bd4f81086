/*
 * Declares a reader that takes a result object and a WMI search and returns product info records.
 */
using System.Collections.Generic;
using SecurityCenterReader.SecurityCenterWmi;

namespace SecurityCenterReader.Utils
{
    public interface IProductInfoReader
    {
        IList<ProductInfoWMISecurityNamespaceBase> ReadInfo(Xml.Data securityCenterResult,
            IWMISecurityCenterSearch securityCenterWMISearch);
    }
}
