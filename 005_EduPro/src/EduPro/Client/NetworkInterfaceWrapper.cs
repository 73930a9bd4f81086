/*
 * Forwards each INetworkInterface member to a System.Net.NetworkInformation.NetworkInterface, so
 * code such as NetworkDiscoverer reads adapters through the interface and can be given other
 * implementations. Every call reads the wrapped object live; nothing is cached.
 */
using System;
using System.Collections.Generic;
using System.Net.NetworkInformation;

namespace EduPro.Client
{
    public class NetworkInterfaceWrapper : INetworkInterface
    {
        private readonly NetworkInterface _networkInterface;

        public NetworkInterfaceWrapper(NetworkInterface networkInterface)
        {
            _networkInterface = networkInterface;
        }

        public IEnumerable<UnicastIPAddressInformation> UnicastIpAddressInformation()
        {
            // Queries the IP properties afresh on each call and returns the unicast address
            // collection that address discovery iterates.
            return _networkInterface.GetIPProperties().UnicastAddresses;
        }

        public IPInterfaceProperties GetIPProperties()
        {
            return _networkInterface.GetIPProperties();
        }

        public IPv4InterfaceStatistics GetIPv4Statistics()
        {
            return _networkInterface.GetIPv4Statistics();
        }

        public IPInterfaceStatistics GetIPStatistics()
        {
            return _networkInterface.GetIPStatistics();
        }

        public PhysicalAddress GetPhysicalAddress()
        {
            return _networkInterface.GetPhysicalAddress();
        }

        public bool Supports(NetworkInterfaceComponent networkInterfaceComponent)
        {
            return _networkInterface.Supports(networkInterfaceComponent);
        }

        public String Id => _networkInterface.Id;

        public String Name => _networkInterface.Name;

        public String Description => _networkInterface.Description;

        public OperationalStatus OperationalStatus => _networkInterface.OperationalStatus;

        public long Speed => _networkInterface.Speed;

        public bool IsReceiveOnly => _networkInterface.IsReceiveOnly;

        public bool SupportsMulticast => _networkInterface.SupportsMulticast;

        public NetworkInterfaceType NetworkInterfaceType => _networkInterface.NetworkInterfaceType;
    }
}
