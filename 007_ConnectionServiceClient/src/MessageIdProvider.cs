
/*
 * Returns a new random GUID, in its default hyphenated text form, for each message id.
 */
namespace ConnectionServiceClient
{
    public class MessageIdProvider : IMessageIdProvider
    {
        public string GetId()
        {
            return System.Guid.NewGuid().ToString();
        }
    }
}
