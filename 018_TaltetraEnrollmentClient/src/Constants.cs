/*
 * Holds the single name under which the enrollment HTTP client is registered.
 */
namespace Taltetra.Enrollment.Client
{
    public static class Constants
    {
        public const string HttpClientName = "enrollment-client";
    }
}
