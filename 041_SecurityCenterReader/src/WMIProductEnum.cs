/*
 * Distinct bit values, so one product may carry several categories combined with OR.
 */
namespace SecurityCenterReader
{
    public enum WMIProductEnum
    {
        None = 0x0000,
        FirewallProduct = 0x0001,
        AntiVirusProduct = 0x0002,
        AntiSpywareProduct = 0x0004,
    }
}
