// Stand-in for NetFwTypeLib, the COM interop library of the Windows Firewall (hnetcfg.dll, ProgID HNetCfg.FwMgr).
// Only the members 041_SecurityCenterReader calls. COM activation by ProgID does not exist under Mono
// (Type.GetTypeFromProgID throws NotImplementedException), so a firewall manager reaches the product only
// through an implementation of these interfaces that a host or a test hands it.
namespace NetFwTypeLib
{
    public interface INetFwMgr
    {
        INetFwPolicy LocalPolicy { get; }
    }

    public interface INetFwPolicy
    {
        INetFwProfile CurrentProfile { get; }
    }

    public interface INetFwProfile
    {
        bool FirewallEnabled { get; set; }
    }
}
