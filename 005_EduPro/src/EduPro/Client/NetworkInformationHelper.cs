/*
 * Lists the machine's local IPv4 addresses with adapter details, ready for JSON serialisation.
 * NetworkDiscoverer walks the interfaces from its replaceable NetworkInterfacesWrapper and keeps
 * only adapters that are up and not loopback, tunnel or unknown. For each one it formats the MAC
 * address and makes one IpAddressInfo per dotted address. The wireless and Taltetra flags come
 * from the adapter type, name and description. By default the list is then ordered Taltetra first,
 * wired next and wireless last, and an exception while collecting yields an empty list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;

namespace EduPro.Client
{
    /// <summary>
    /// Each instance is one address entry. The JSON names are lower-case, and IsTaltetra is
    /// serialised as "isimpero".
    /// </summary>
    public class IpAddressInfo
    {
        [Newtonsoft.Json.JsonProperty("hostname")]
        public string HostName { get; set; }

        [Newtonsoft.Json.JsonProperty("adaptername")]
        public string AdapterName = "";

        [Newtonsoft.Json.JsonProperty("ipaddress")]
        public string IpAddress = "";

        [Newtonsoft.Json.JsonProperty("macaddress")]
        public string MacAddress = "";

        [Newtonsoft.Json.JsonProperty("iswireless")]
        public bool IsWireless = false;

        [Newtonsoft.Json.JsonProperty("isimpero")]
        public bool IsTaltetra = false;

        [Newtonsoft.Json.JsonProperty("adaptertype")]
        public string AdapterType = "";
    }

    public class NetworkDiscoverer
    {
        /// <summary>
        /// These are the defaults used by the parameterless overload: sort the list, with wireless
        /// adapters last.
        /// </summary>
        private const bool SortList = true;
        private const bool SortOrderWirelessLast = true;

        /// <summary>
        /// The property is settable so that a different interface source can be supplied.
        /// </summary>
        public NetworkInterfacesWrapper NetworkInterfaces { get; set; }  = new NetworkInterfacesWrapper();

        public List<IpAddressInfo> GetLocalIPAddresses()
        {
            return GetLocalIPAddresses(SortList, SortOrderWirelessLast);
        }

        public List<IpAddressInfo> GetLocalIPAddresses(bool pSortList, bool pSortOrderWirelessLast)
        {
            var functionReturnValue = new List<IpAddressInfo>();
            // This is the unsorted collection. Sort copies it into functionReturnValue, or it is
            // returned directly when sorting is off.
            var ret = new List<IpAddressInfo>();
            const string cNotWifi = "Wireless";
            const string cNotEthernet = "vmware";
            const string cNotEthernetDesc = "vmware";
            const string cNotTaltetra = "taltetra";
            
            try
            {
                foreach (INetworkInterface networkInterface in NetworkInterfaces.GetAllNetworkInterfaces())
                {
                    if (networkInterface.OperationalStatus == OperationalStatus.Up)
                    {
                        if (networkInterface.NetworkInterfaceType != NetworkInterfaceType.Loopback
                            && networkInterface.NetworkInterfaceType != NetworkInterfaceType.Tunnel
                            && networkInterface.NetworkInterfaceType != NetworkInterfaceType.Unknown)
                        {
                            string strAdapterName = networkInterface.Name;
                            string strMacAddress = networkInterface.GetPhysicalAddress().ToString();
                            // An adapter with no physical address keeps an empty MAC string.
                            if (strMacAddress.Length > 0)
                            {
                                // Inserts a colon between each byte pair of the 12-hex-digit text,
                                // so 001A2B3C4D5E becomes 00:1A:2B:3C:4D:5E.
                                strMacAddress = strMacAddress.Substring(0, 2) + ":" + strMacAddress.Substring(2, 2) + ":" + strMacAddress.Substring(4, 2) + ":" + strMacAddress.Substring(6, 2) + ":" + strMacAddress.Substring(8, 2) + ":" + strMacAddress.Substring(10, 2);
                            }
                            foreach (var unicastIPAddressInformation in networkInterface.UnicastIpAddressInformation())
                            {
                                string strIpAddress = "";

                                strIpAddress = unicastIPAddressInformation.Address.ToString();
                                // Keeps only addresses whose text contains a dot, which selects
                                // dotted IPv4 forms and drops ordinary IPv6 text.
                                if (strIpAddress.Contains("."))
                                {
                                    // The host name is looked up once for every kept address, and
                                    // a failed lookup gives an empty name.
                                    string strHostName = GetHostName();
                                    var ipAddressInfo = new IpAddressInfo { AdapterName = strAdapterName, IpAddress = strIpAddress, MacAddress = strMacAddress, IsTaltetra = false, HostName = strHostName };

                                    if (networkInterface.NetworkInterfaceType == NetworkInterfaceType.Wireless80211)
                                    {
                                        ipAddressInfo.IsWireless = true;
                                    }
                                    ipAddressInfo.AdapterType = networkInterface.NetworkInterfaceType.ToString();
                                    // Adapters whose name contains "Wireless" or "vmware", or
                                    // whose description contains "vmware" (in any case), are also
                                    // flagged wireless. They get "(Wireless)" appended to the
                                    // type, for example "Ethernet(Wireless)".
                                    if (networkInterface.Name.IndexOf(cNotWifi, StringComparison.OrdinalIgnoreCase) > -1 || networkInterface.Name.IndexOf(cNotEthernet, StringComparison.OrdinalIgnoreCase) > -1 || networkInterface.Description.IndexOf(cNotEthernetDesc, StringComparison.OrdinalIgnoreCase) > -1)
                                    {
                                        ipAddressInfo.IsWireless = true;
                                        ipAddressInfo.AdapterType += "(Wireless)";
                                    }
                                    // Only the adapter name, not its description, decides the
                                    // Taltetra flag.
                                    if (networkInterface.Name.IndexOf(cNotTaltetra, StringComparison.OrdinalIgnoreCase) > -1)
                                    {
                                        ipAddressInfo.IsTaltetra = true;
                                    }
                                    if ((strIpAddress.Length > 0))
                                    {
                                        ret.Add(ipAddressInfo);
                                    }
                                }
                            }
                        }
                    }
                }

                if (pSortList)
                    Sort(pSortOrderWirelessLast, ret, functionReturnValue);
                else
                    functionReturnValue = ret;
            }
            catch (Exception ex)
            {
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Moves entries into functionReturnValue in three passes: Taltetra entries first, then
        /// non-wireless entries (or wireless ones when pSortOrderWirelessLast is false), then the
        /// rest. Each pass walks backwards, so order within a group is reversed. For example, [A
        /// wired, B wireless, C wired] becomes [C, A, B].
        /// </summary>
        private static void Sort(bool pSortOrderWirelessLast, List<IpAddressInfo> ret, List<IpAddressInfo> functionReturnValue)
        {
            for (int i = ret.Count - 1; i >= 0; i--)
            {
                if (ret[i].IsTaltetra)
                {
                    functionReturnValue.Add(ret[i]);
                    // Removing while iterating from the end keeps the remaining indexes valid.
                    ret.RemoveAt(i);
                }
            }
            for (int i = ret.Count - 1; i >= 0; i--)
            {
                if (pSortOrderWirelessLast)
                {
                    if (!ret[i].IsWireless)
                    {
                        functionReturnValue.Add(ret[i]);
                        ret.RemoveAt(i);
                    }
                }
                else
                {
                    if (ret[i].IsWireless)
                    {
                        functionReturnValue.Add(ret[i]);
                        ret.RemoveAt(i);
                    }
                }
            }

            // The last pass copies without removing anything; the caller does not use ret
            // afterwards.
            for (int i = ret.Count - 1; i >= 0; i--)
            {
                functionReturnValue.Add(ret[i]);
            }
        }

        private string GetHostName()
        {
            string strHostName;
            try
            {
                strHostName = System.Net.Dns.GetHostName();
            }
            catch (Exception ex)
            {
                strHostName = "";
            }
            return strHostName;
        }
    }
}
