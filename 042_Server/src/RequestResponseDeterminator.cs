/*
 * Classifies a command: SendOpenWindows is a request, MyOpenWindows is a response, and every other
 * command is Unknown.
 */
namespace Server
{
    public class RequestResponseDeterminator
    {
        public static MessageType GetMessageType(CommandName command)
        {
            switch (command)
            {
                case CommandName.MyOpenWindows:
                {
                    return MessageType.Response;
                }
                case CommandName.SendOpenWindows:
                {
                    return MessageType.Request;
                }
                default:
                    return MessageType.Unknown;
            }
        }
    }
}
