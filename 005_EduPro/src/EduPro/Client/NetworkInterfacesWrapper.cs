/*
 * Wraps each system network interface in a NetworkInterfaceWrapper. The method is virtual so that
 * a subclass can return other interfaces.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;

namespace EduPro.Client
{
    public class NetworkInterfacesWrapper
    {
        public virtual IEnumerable<INetworkInterface> GetAllNetworkInterfaces()
        {
            // The system snapshot is taken when the method is called, while the wrapping happens
            // lazily as the result is enumerated.
            return NetworkInterface.GetAllNetworkInterfaces().Select(i => new NetworkInterfaceWrapper(i));
        }
    }
}
