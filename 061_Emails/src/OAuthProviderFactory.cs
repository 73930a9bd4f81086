namespace Emails
{
    public class OAuthProviderFactory
    {
    }
}
