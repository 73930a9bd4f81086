/*
 * Decides whether monitoring should run by checking this machine's IPv4 addresses against the IP
 * ranges in the settings. The factory supplies the address lookup as a delegate. That delegate
 * resolves the host name through DNS and keeps only IPv4 entries. Because it is a delegate, the
 * lookup runs again on every ShouldMonitor call, and a fixed list can be passed in its place.
 */
using SharedDataModels.ConditionalMonitoring;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using GarneRo.Core.Extensions;

namespace Client.ConditionalMonitoring
{
    public static class ConditionalMonitoringFactory
    {
        public static ConditionalMonitoring Build(Settings conditionalMonitoringSettings)
        {
            return new ConditionalMonitoring(
                conditionalMonitoringSettings, 
                    () => Dns.GetHostEntry(Dns.GetHostName()).AddressList.Where(ip => ip.AddressFamily == AddressFamily.InterNetwork)
            );
        }

    }
    public class ConditionalMonitoring
    {
        private readonly Settings _conditionalMonitoringSettings;
        private readonly Func<IEnumerable<IPAddress>> _getIPv4Addresses;

        public ConditionalMonitoring(Settings conditionalMonitoringSettings, Func<IEnumerable<IPAddress>> getIPv4Addresses)
        {
            _getIPv4Addresses = getIPv4Addresses;
            _conditionalMonitoringSettings = conditionalMonitoringSettings;
        }

        public bool ShouldMonitor()
        {
            // With no ranges configured, monitoring is always on and the address lookup is never
            // called.
            if (!_conditionalMonitoringSettings.IpRanges.Any())
            {
                return true;
            }
            var ipv4Addresses = _getIPv4Addresses().ToList();
            // With no IPv4 address, no range can match, so the fallback action in the settings
            // decides: only FallbackAction.Enable gives true.
            if (!ipv4Addresses.Any())
            {
                return SpecifiedDefault();
            }
            
            return LocalIpsInSpecifiedRanges(ipv4Addresses); 
        }

        private bool SpecifiedDefault()
        {
            return _conditionalMonitoringSettings.FallbackAction == FallbackAction.Enable;
        }

        private bool LocalIpsInSpecifiedRanges(IEnumerable<IPAddress> ipv4Addresses)
        {
            var ranges = IpRangesFromSettings();

            return ipv4Addresses.Any((ipv4Address => ipv4Address.InAnyRange(ranges)));
        }

        private List<Tuple<IPAddress, IPAddress>> IpRangesFromSettings()
        {
            // Each range's Start and End strings go through IPAddress.Parse, so one malformed
            // entry throws FormatException out of ShouldMonitor.
            return _conditionalMonitoringSettings.IpRanges
                .Select(ipRange => new Tuple<IPAddress, IPAddress>(IPAddress.Parse(ipRange.Start), IPAddress.Parse(ipRange.End)))
                .ToList();
        }
    }
}
