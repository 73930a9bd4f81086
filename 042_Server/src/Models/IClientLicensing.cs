namespace Server.Models
{
    public interface IClientLicensing
    {
        int LicensedWorkstationCount();
    }
}
