/*
 * Authorisation level of a client: workstation or console.
 */
namespace Server.Services
{
    public enum ClientAuthLevel
    {
        Workstation,
        Console,
    }
}
