/*
 * Exposes one network adapter behind an interface. It gives identity, operational status, speed,
 * receive-only and multicast flags, type, addresses, IP properties, statistics and the physical
 * address, named as on System.Net.NetworkInformation.NetworkInterface.
 */
using System.Collections.Generic;
using System.Net.NetworkInformation;

namespace EduPro.Client
{
    public interface INetworkInterface
    {
        string Id { get; }

        string Name { get; }

        string Description { get; }

        OperationalStatus OperationalStatus { get; }

        long Speed { get; }

        bool IsReceiveOnly { get; }

        bool SupportsMulticast { get; }

        NetworkInterfaceType NetworkInterfaceType { get; }

        /// <summary>
        /// NetworkInterface has no member of this name; this one returns the adapter's unicast
        /// address entries directly as a sequence.
        /// </summary>
        IEnumerable<UnicastIPAddressInformation> UnicastIpAddressInformation();

        IPInterfaceProperties GetIPProperties();

        /// <summary>
        /// IPv4 statistics are kept separate from GetIPStatistics, which returns the broader
        /// IPInterfaceStatistics type.
        /// </summary>
        IPv4InterfaceStatistics GetIPv4Statistics();

        IPInterfaceStatistics GetIPStatistics();

        PhysicalAddress GetPhysicalAddress();

        /// <summary>
        /// Takes a NetworkInterfaceComponent such as IPv4 or IPv6 and reports whether the adapter
        /// supports it.
        /// </summary>
        bool Supports(NetworkInterfaceComponent networkInterfaceComponent);
    }
}
