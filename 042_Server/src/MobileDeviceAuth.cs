/*
 * Holds named logon error code constants and the parameters of a mobile device logon request. The
 * parameters are username, password, a client number, a logoff time, and whether logout is
 * allowed.
 */
namespace Server
{
    public class MobileDeviceAuth
    {
        public const int ERROR_LOGON_FAILURE = 1326;
        public const int ERROR_ACCOUNT_RESTRICTION = 1327;
        public const int ERROR_INVALID_LOGON_HOURS = 1328;
        public const int ERROR_INVALID_WORKSTATION = 1329;
        public const int ERROR_PASSWORD_EXPIRED = 1330;
        public const int ERROR_ACCOUNT_DISABLED = 1331;
        public const int ERROR_NO_LOGON_SERVERS = 1311;
    }

    public class MobileDeviceAuthParams
    {
        public string Username { get; set; }

        public string Password { get; set; }

        public int ClientArray { get; set; }

        public long LogoffTime { get; set; }

        public bool AllowLogout { get; set; }
    }
}
