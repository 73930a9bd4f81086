/*
 * The reply channel for one message. It exposes the message id, timeout and expiry time, and can
 * send a result as a string or as a JSON token, or send an error.
 */
using System;
using Newtonsoft.Json.Linq;

namespace EduPro.Client
{
    public interface IClientResponseTransmitter
    {
        string MessageId { get; }
        TimeSpan Timeout { get; }
        /// <summary>
        /// Expiry is stated in UTC, so compare it with DateTime.UtcNow rather than with local time.
        /// </summary>
        DateTime ExpiryTimeUtc { get; }

        void SendResponse(string propertyData);
        void SendResponse(JToken jToken);

        void SendError(string error);
    }
}
