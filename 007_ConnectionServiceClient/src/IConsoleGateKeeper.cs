/*
 * Declares a check on whether a given user identity may access the console.
 */
using ConnectionServiceClient.Models;

namespace ConnectionServiceClient
{
    public interface IConsoleGateKeeper
    {
        bool CanAccessConsole(UserIdentity identity);
    }
}
