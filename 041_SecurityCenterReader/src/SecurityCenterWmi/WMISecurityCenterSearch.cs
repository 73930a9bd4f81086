using System;
using System.Text;
using System.Collections.Specialized;
using System.Collections.Generic;
using System.Management;
using SecurityCenterReader.Xml;

namespace SecurityCenterReader.SecurityCenterWmi
{
    /// <summary>
    /// A class to retrieve products information from Windows Management Instrumentation
    /// SecurityCenter namespace
    /// </summary>
    public class WMISecurityCenterSearch
        : IWMISecurityCenterSearch
    {
        private const string WMIInstanceGuidPropertyName = "instanceGuid";

        private const string WMIDisplayNamePropertyName = "displayName";

        private const string WMIPathToSignedProductExePropertyName = "pathToSignedProductExe";

        private const string WMIProductStatePropertyName = "productState";

        private const string WMIEnabledPropertyName = "enabled";

        private const string WMIProductHasNotifiedUserPropertyName = "productHasNotifiedUser";

        private const string WMIProductWantsWscNotificationsPropertyName = "productWantsWscNotifications";

        private const string WMIProductCompanyNamePropertyName = "companyName";

        private const string WMIVersionNumberPropertyName = "versionNumber";

        private const string WMIPathToSignedReportingExePropertyName = "pathToSignedReportingExe";

        private const string WMITimestampPropertyName = "timestamp";

        private const string WMIProductUptoDatePropertyName = "productUptoDate";

        private const string WMISecurityCenter2Namespace = "SecurityCenter2";

        private const string WMISecurityCenterNamespace = "SecurityCenter";

        private const string WMISecurityCenter2SecurityNamespace = @"CIMV2\Security\MicrosoftVolumeEncryption";

        private const int WMISecurityCenterNameSpaceOSVersionMajorValueMax = 5;

		/// <summary>
        /// Gets the products information.
        /// </summary>
        /// <param name="securityCenterResult">The security center result.</param>
        /// <param name="productType">Type of the product.</param>
        /// <returns> A ProductInfoWMISecurityNamespaceBase Object containing a list with product information </returns>
        public IList<ProductInfoWMISecurityNamespaceBase> GetProductsInfo(Data securityCenterResult, WMIProductEnum productType)
        {
            string wmiNamespace = this.GetWmiNamespace();
            IList<NameValueCollection> products = this.QueryWMI(wmiNamespace, productType.ToString(), securityCenterResult);
            var result = CreateWMISearchResult(products, wmiNamespace == WMISecurityCenter2Namespace, productType);
            return result;
        }

        /// <summary>
        /// Queries the WMI.
        /// </summary>
        /// <param name="nameSpaceWMI">The Name Space of the class</param>
        /// <param name="className">Name of the class.</param>
        /// <param name="securityCenterResult">The security center result.</param>
        /// <returns> a collection of Name Value pairs that represents queried properties and values </returns>
        public virtual IList<NameValueCollection> QueryWMI(
            string nameSpaceWMI, string className, Data securityCenterResult)
        {
            List<NameValueCollection> result = null;
            try
            {
                var oq = new ObjectQuery(string.Format("SELECT * FROM  {0}", className));
                var scopeStr = string.Format(@"\\{0}\root\{1}", "localhost", nameSpaceWMI);
                using (var mngmntObjColl = this.GetManagementObjectCollection(scopeStr, oq))
                {
                    if (mngmntObjColl != null)
                    {
                        result = new List<NameValueCollection>();
                        foreach (var mngmntObj in mngmntObjColl)
                        {
                            var properties = new NameValueCollection();
                            foreach (var prop in mngmntObj.Properties)
                            {
                                if (prop.Value != null)
                                {
                                    properties.Add(prop.Name, prop.Value.ToString());
                                }
                            }

                            LogFunctions.AddLogEntry(securityCenterResult, BuildProductInfo(securityCenterResult, properties));
                            result.Add(properties);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                var managementException = exception as ManagementException;
                if (managementException != null && managementException.ErrorCode == ManagementStatus.InvalidNamespace)
                {
                    LogFunctions.AddLogEntry(
                        securityCenterResult, 
                        string.Format(
                            "WMI namespace {0} not found in OS Version Major {1} Minor {2}", 
                            nameSpaceWMI,
                            Environment.OSVersion.Version.Major,
                            Environment.OSVersion.Version.Minor));
                }

                LogFunctions.HandleException(exception, securityCenterResult);
            }
            
            return result;
        }

        /// <summary>
        /// This methods will be virtual in order to be mocked in unit tests
        /// </summary>
        /// <param name="path">Management Path</param>
        /// <param name="query">Management Query</param>
        /// <returns>The objects returned by the query</returns>
        public virtual ManagementObjectCollection GetManagementObjectCollection(string path, ObjectQuery query)
        {
            var scope = new ManagementScope(path);
            scope.Connect();
            ManagementObjectCollection mngmntObjColl = null;
            using (var mngmntObjSearch = new ManagementObjectSearcher(scope, query))
            {
                mngmntObjColl = mngmntObjSearch.Get();
            }

            return mngmntObjColl;
        }

        /// <summary>
        /// Return the WMI namespace that should be used for the current OS version 
        /// The Windows XP can't use SecurityCenter2 WMI Namespace. If called in that platform 
        /// the same string that identifies the SecurityCenter WMI Namespace version
        /// will be returned. On later OS versions the SecurityCenter2 namespace version is returned
        /// for use in WMI searches/query
        /// </summary>
        /// <returns>Returns the WMI Namespace version in string format</returns>
        public virtual string GetWmiNamespace()
        {
            string result = Environment.OSVersion.Version.Major > WMISecurityCenterNameSpaceOSVersionMajorValueMax ? WMISecurityCenter2Namespace : WMISecurityCenterNamespace;
            return result;
        }

        /// <summary>
        /// Return the WMI namespace to be used for disk encryption status for the current OS version.
        /// The Windows XP can't use CIMV2\Security\MicrosoftVolumeEncryption  WMI Namespace. In this case
        /// an empty string is returned.
        /// This methods will be virtual in order to be mocked in unit tests
        /// </summary>
        /// <returns>Returns the WMI Namespace in string format, or an empty string before Vista</returns>
        public virtual string GetWmiSecurityNamespace()
        {
            string result = Environment.OSVersion.Version.Major > WMISecurityCenterNameSpaceOSVersionMajorValueMax ? WMISecurityCenter2SecurityNamespace : string.Empty;
            return result;
        }

        public static List<ProductInfoWMISecurityNamespaceBase> CreateWMISearchResult(IList<NameValueCollection> nameValueCollectionOfProducts, bool security2Namespace, WMIProductEnum productType)
        {
            var result = new List<ProductInfoWMISecurityNamespaceBase>();

            
            if (nameValueCollectionOfProducts == null)
            {
                return result;
            }

            ProductInfoWMISecurityNamespaceBase wmiSecurityProduct;

            foreach (var nameValueProducts in nameValueCollectionOfProducts)
            {
                if (security2Namespace)
                {
                    var wmiSecurityProductNamespace2 = new ProductInfoWMISecurity2Namespace() 
                    {
                        PathToSignedReportingExe = nameValueProducts.Get(WMIPathToSignedReportingExePropertyName),
                        Timestamp = nameValueProducts.Get(WMITimestampPropertyName)
                    };

                    wmiSecurityProduct = wmiSecurityProductNamespace2;
                }
                else
                {
                    var wmiSecurityProductNamespace = new ProductInfoWMISecurityNamespace()
                    {
                        ProductHasNotifiedUser = nameValueProducts.Get(WMIProductHasNotifiedUserPropertyName),
                        ProductWantsWscNotifications = nameValueProducts.Get(WMIProductWantsWscNotificationsPropertyName),
                        VersionNumber = nameValueProducts.Get(WMIVersionNumberPropertyName),
                        ProductUptoDate = nameValueProducts.Get(WMIProductUptoDatePropertyName),
                        Enabled = nameValueProducts.Get(WMIEnabledPropertyName),
                        CompanyName = nameValueProducts.Get(WMIProductCompanyNamePropertyName)
                    };

                    wmiSecurityProduct = wmiSecurityProductNamespace;
                }

                wmiSecurityProduct.ProductType = productType;
                wmiSecurityProduct.InstanceGuid = nameValueProducts.Get(WMIInstanceGuidPropertyName);
                wmiSecurityProduct.DisplayName = nameValueProducts.Get(WMIDisplayNamePropertyName);
                wmiSecurityProduct.PathToSignedProductExe = nameValueProducts.Get(WMIPathToSignedProductExePropertyName);
                wmiSecurityProduct.SetProductState(productType, nameValueProducts.Get(WMIProductStatePropertyName));
                result.Add(wmiSecurityProduct);
            }

            return result;
        }

        public static string BuildProductInfo(Data securityCenterResult, NameValueCollection properties)
        {
            var productInfoMessage = new StringBuilder();
            foreach (var key in properties.AllKeys)
            {
                productInfoMessage.Append(key + ": " + properties[key] + Environment.NewLine);
            }

            return productInfoMessage.ToString();
        }
    }
}
