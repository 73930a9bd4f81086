namespace SecurityCenterReader.SecurityCenterWmi
{
    /// <summary>
    /// This is up-level (higher information) version of the Firewall product info available when calling WMI on SecurityCenter2
    /// Timestamp is only available when calling for Antivirus and Antispyware, all the other objects expose this as part of the 
    /// product state.
    /// </summary>
    public class ProductInfoWMISecurity2Namespace : ProductInfoWMISecurityNamespaceBase
    {
        public string PathToSignedReportingExe { get; set; }
        public string Timestamp { get; set; }
    }
}
