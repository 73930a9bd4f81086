using System.Collections.Generic;
using System.Management;
using System.Xml.Linq;

namespace FenviRen.Providers
{
    /// <summary>
    /// Describes the network adapters that are connected (NetConnectionStatus 2), each as an XML fragment.
    /// </summary>
    public class NetworkProvider
    {
        public IEnumerable<string> RetrieveNetworkStatus()
        {
            var networks = new List<string>();
            foreach (ManagementObject adapter in new ManagementObjectSearcher("select * from Win32_NetworkAdapter where NetConnectionStatus = 2").Get())
            {
                networks.Add(new XElement("Name", adapter["Name"]).ToString()
                    + new XElement("NetConnectionID", adapter["NetConnectionID"])
                    + new XElement("MACAddress", adapter["MACAddress"]));
            }
            return networks;
        }
    }
}
