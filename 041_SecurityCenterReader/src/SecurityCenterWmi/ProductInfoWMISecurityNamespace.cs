namespace SecurityCenterReader.SecurityCenterWmi
{
    /// <summary>
    /// This stores all of the propeties exposed by the Firewall WMI call.
    /// </summary>
    public class ProductInfoWMISecurityNamespace : ProductInfoWMISecurityNamespaceBase
    {
        // These properties are not exposed for WMI Firewall product call.
        public string Enabled { get; set; }
        public string ProductUptoDate { get; set; }
        public string ProductHasNotifiedUser { get; set; }
        public string ProductWantsWscNotifications { get; set; }

        public string CompanyName { get; set; }
        public string VersionNumber { get; set; }
    }
}
