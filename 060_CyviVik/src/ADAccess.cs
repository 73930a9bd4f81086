using Server.Controllers;

namespace CyviVik
{
    /// <summary>Stands in for the domain's Active Directory, which this server cannot reach: every password change fails with the reason.</summary>
    public class ADAccess : IADAccess
    {
        public string ChangeUserAccountPassword(string pUserAccountName, string pNewUserAccountPassword, bool pMakeUserEnterNewPasswordAfterLogon)
        {
            return "No Active Directory domain is reachable from this server";
        }
    }
}
