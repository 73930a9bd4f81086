namespace ConnectionServiceClient
{
    /// <summary>
    /// Build the appropriate message for an event raised by the connection service.
    /// </summary>
    public interface IServerEventMessageBuilder
    {
        /// <summary>
        /// Build a more specialized form of the <see cref="ServerEvent"/>.
        /// </summary>
        /// <param name="serializeObject">The serialize Server Event to convert.</param>
        /// <returns>The specialized message form.</returns>
        ServerEventMessage Build(ServerEvent serializeObject);
    }
}
