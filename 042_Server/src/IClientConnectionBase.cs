/*
 * Sends data on a client connection, optionally as a reply to a confirmation code.
 */
namespace Server
{
    public interface IClientConnectionBase
    {
        bool SendData(string pData, int pReplayingToConfirmationCode = -1);
    }
}
