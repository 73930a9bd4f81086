#region Using directives
using SecurityCenterReader.Xml;
using NetFwTypeLib;
#endregion

namespace SecurityCenterReader.NetCfg
{
    public interface INetCfgFirewallChecker
    {
        /// <summary>
        /// Determines whether the firewall is enabled according to the network configuration.
        /// </summary>
        /// <param name="securityCenterResult">The security center result.</param>
        /// <returns>
        /// In case of failing, return _null
        /// </returns>
        bool? FireWallEnabledByNetCfg(Data securityCenterResult);

        /// <summary>
        /// Gets the net fw MGR.
        /// </summary>
        /// <param name="securityCenterResult">The security center result.</param>
        /// <returns>Firewall manager interface</returns>
        INetFwMgr GetNetFwMgr(Data securityCenterResult);
    }
}
