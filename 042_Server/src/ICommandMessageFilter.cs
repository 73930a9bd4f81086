/*
 * Decides whether a command should be allowed for a given client.
 */
using Server.Services;

namespace Server
{
    public interface ICommandMessageFilter
    {
        bool ShouldAllow(CommandName command, IClient client);
    }
}
