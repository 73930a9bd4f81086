namespace ConnectionServiceClient
{
    /// <summary>
    /// Serialize sub-messages as JSON.
    /// </summary>
    /// <remarks>
    /// The connection service itself does not need knowledge of the serialization format.
    /// Hence this interface.
    /// </remarks>
    public interface ISerializer
    {
        /// <summary>
        /// Serialize a message into a compatible sub-message.
        /// </summary>
        /// <param name="o">The object to serialize.</param>
        /// <returns>A JSON string.</returns>
        string SerializeObject(object o);
    }
}
