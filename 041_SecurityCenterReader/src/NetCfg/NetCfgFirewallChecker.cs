using System;
using NetFwTypeLib;
using SecurityCenterReader.Extensions;
using Data = SecurityCenterReader.Xml.Data;

namespace SecurityCenterReader.NetCfg
{
    public class NetCfgFirewallChecker : INetCfgFirewallChecker
    {
        /// <summary>
        /// This method call the NetCfg.fwmgr.dll for the firewall status only if no firewall is discovered by WMI call.
        /// It will add a new firewall product info to the output.
        /// </summary>
        /// <param name="securityCenterResult"></param>
        /// <returns></returns>
        public bool? FireWallEnabledByNetCfg(Data securityCenterResult)
        {
            try
            {
                INetFwMgr mgr = GetNetFwMgr(securityCenterResult);

                if (mgr == null) //exception handled in GetNetFwMgr.
                {
                    return null;
                }

                return mgr.LocalPolicy.CurrentProfile.FirewallEnabled;
            }
            catch (Exception e)
            {
                LogFunctions.HandleException(e, securityCenterResult);
            }
            return null;
        }

        public virtual INetFwMgr GetNetFwMgr(Data securityCenterResult)
        {
            try
            {
                string typeName = "HNetCfg.FwMgr";
                string hostName = "localhost";
                bool throwOnError = false;
                Type type = Type.GetTypeFromProgID(typeName, hostName, throwOnError);
                INetFwMgr firewallManager = (INetFwMgr)Activator.CreateInstance(type);

                return firewallManager;
            }
            catch (Exception e)
            {
                LogFunctions.HandleException(e, securityCenterResult);
            }

            return null;
        }
    }
}
