/*
 * Builds a canned ECHO reply for two commands, with the client session ID and sender ID embedded.
 * MyOpenWindows gets a STOPOPENWINDOWS reply, SendOpenWindows gets a MYOPENWINDOWS reply, and any
 * other command gets an empty string.
 */
namespace Server
{
    public class DummyEchoMessageResponder
    {
        private const char Delim1 = '\u0001';
        private const char Delim2 = '\u0002';

        public static string BuildDummyResponse(CommandName command, int senderID, int clientSessionID)
        {
            switch (command)
            {
                case CommandName.MyOpenWindows:
                {
                    // Fields are separated by Delim1 and the message ends with Delim2. The two
                    // adjacent Delim1 after ECHO leave an empty field before the session ID.
                    return string.Format("ECHO{0}{1}{2}{3}STOPOPENWINDOWS{4}{5}{6}", Delim1, Delim1, clientSessionID, Delim1, Delim1, senderID, Delim2);
                }
                case CommandName.SendOpenWindows:
                {
                    return string.Format("ECHO{0}{1}{2}{3}MYOPENWINDOWS{4}{5}{6}", Delim1, Delim1, clientSessionID, Delim1, Delim1, senderID, Delim2);
                }
                default:
                    return "";
            }
        }
    }
}
