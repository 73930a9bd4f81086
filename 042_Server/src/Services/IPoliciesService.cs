/*
 * Declares service contracts for managed policy names, building and sending chat messages, the
 * license key, and the users found in captures that a given user can access.
 */
using System.Collections.Generic;

namespace Server.Services
{
    public interface IPoliciesService
    {
        IEnumerable<string> GetManagedPolicies();
    }

    public interface ISendMessageService
    {
        string BuildRtfMessage(string font, string sender, string message);
        /// <summary>
        /// SendMessageService treats this argument as RTF and converts it to HTML only for Chrome
        /// OS clients.
        /// </summary>
        void SendMessageToClients(Controllers.ClientDetails[] clientDetails, string html);
    }

    public interface IServerDetailsService
    {
        string LicenseKey();
    }

    public interface IUserAggregatorService
    {
        IEnumerable<string> UsersWithCaptures(string user);
    }
}
