using System.Collections.Generic;
using System.Collections.Specialized;

namespace SecurityCenterReader.SecurityCenterWmi
{
    public interface IWMISecurityCenterSearch
    {
        /// <summary>
        /// Gets the products info.
        /// </summary>
        /// <param name="securityCenterResult">The security center result.</param>
        /// <param name="productType">Type of the product.</param>
        IList<ProductInfoWMISecurityNamespaceBase> GetProductsInfo(Xml.Data securityCenterResult,
            WMIProductEnum productType);

        /// <summary>
        /// Queries WMI for specific class in namespace.
        /// </summary>
        IList<NameValueCollection> QueryWMI(string nameSpaceWMI,
            string className, Xml.Data securityCenterResult);

        /// <summary>
        /// Gets the WMI security namespace.
        /// </summary>
        string GetWmiSecurityNamespace();

        /// <summary>
        /// Gets the WMI namespace.
        /// </summary>
        string GetWmiNamespace();
    }
}
