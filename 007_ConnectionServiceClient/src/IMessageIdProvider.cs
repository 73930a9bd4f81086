using System;

namespace ConnectionServiceClient
{
    /// <summary>
    /// Provide a new message id provider.
    /// </summary>
    /// <remarks>
    /// This interface can be provided with other implementations if required.
    /// For example: a Guid generator whilst keeping control of the message id path.
    /// </remarks>
    public interface IMessageIdProvider
    {
        /// <summary>
        /// Gets the new message id.
        /// </summary>
        /// <returns>The new message id.</returns>
        string GetId();
    }
}
