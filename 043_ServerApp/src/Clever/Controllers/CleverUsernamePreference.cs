namespace ServerApp.Clever.Controllers
{
    public enum CleverUsernamePreference
    {
        DistrictUsername,
        Email
    }
}
