/*
 * Builds an email sender from the OAuth provider, server, port, credentials and SSL flags.
 */
using Emails;

namespace Server.Email
{
    public interface IEmailProvider
    {
        IEmail BuildEmail(string oauthProvider, string mailServer, int mailServerPort, string mailServerUsername, string mailServerPassword, bool useSsl, bool disableSsl);
    }
}
