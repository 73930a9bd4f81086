namespace Server.Controllers
{
    public interface IADAccess
    {
        /// <summary>
        /// Returns null on success, an error string on failure.
        /// </summary>
        string ChangeUserAccountPassword(string pUserAccountName, string pNewUserAccountPassword, bool pMakeUserEnterNewPasswordAfterLogon);
    }
}
