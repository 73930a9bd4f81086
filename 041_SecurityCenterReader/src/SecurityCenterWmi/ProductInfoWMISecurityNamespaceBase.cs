/*
 * Holds the fields shared by WMI security product entries and keeps one state string per
 * WMIProductEnum key, so a merged entry covering several types can answer for each one.
 * SetProductState and GetProductState share a LastState fallback.
 */
using System.Collections.Generic;
using SecurityCenterReader.Extensions;

namespace SecurityCenterReader.SecurityCenterWmi
{
    /// <summary>
    /// This stores the base set of propeties common between WMI calls in the 
    /// SecurityCenter2 and SecurityCenter namespaces when querying for AV, AS or FW.
    /// </summary>
    public abstract class ProductInfoWMISecurityNamespaceBase
    {
        public WMIProductEnum ProductType { get; set; }
        public string InstanceGuid { get; set; }
        public string DisplayName { get; set; }
        public string PathToSignedProductExe { get; set; }

        private Dictionary<WMIProductEnum, string> _productStates;
        private Dictionary<WMIProductEnum, string> ProductStates
        {
            get
            {
                if (_productStates == null)
                {
                    _productStates = new Dictionary<WMIProductEnum, string>();
                }
                return _productStates;
            }
        }
        private string LastState { get; set; }
        

        /// <summary>
        /// Looks up the exact key first; if that is missing or blank, it returns the most recently
        /// set state, or null if none was ever set.
        /// </summary>
        public string GetProductState(WMIProductEnum productType)
        {
            string result = null;
            ProductStates.TryGetValue(productType, out result);
            if (result.IsNullOrWhiteSpace())
            {
                result = LastState;
            }
            return result;
        }

        /// <summary>
        /// Null states are ignored and never overwrite LastState, but an empty string is still
        /// stored.
        /// </summary>
        public void SetProductState(WMIProductEnum productType, string productState)
        {
            if (productState != null)
            {
                LastState = productState;
                ProductStates[productType] = productState;
            }
        }

        /// <summary>
        /// True when any bit of the argument is also set in ProductType, so a combined flag
        /// argument matches on any shared bit.
        /// </summary>
        public bool ProductHasType(WMIProductEnum productTypeToBeChecked)
        {
            return (ProductType & productTypeToBeChecked) > 0;
        }
    }
}
