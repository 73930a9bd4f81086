namespace ServerApp.Clever.Controllers
{
    /// <summary>The server's username calculator names the same two preferences PreferDistrictUsername and PreferEmail.</summary>
    public enum CleverUsernamePreference
    {
        DistrictUsername,
        Email,
        PreferDistrictUsername = DistrictUsername,
        PreferEmail = Email
    }
}
