/*
 * Enumerations of command names and message kinds, each ending with Unknown.
 */
namespace Server
{
    public enum CommandName
    {
        MyOpenWindows = 0,
        SendOpenWindows,
        SendSessionHistory,
        Unknown
    };

    public enum MessageType
    {
        Request = 0,
        Response,
        Unknown
    }
}
