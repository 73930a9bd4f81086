/*
 * Delegate signatures for a server response string, status update events, and a string-returning
 * client-message callback.
 */
namespace ClientExam
{
    public delegate void ServerCommandResponseDelegate(string szResponse);
    public delegate void StatusUpdateEventHandler(object sender, StatusUpdateEventArgs e);
    public delegate string delMessageToSend(object sender, ClientShell.ClientMessageEventArgs e);
}
