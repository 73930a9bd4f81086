/*
 * Holds the decoded length and type of one message read from the relay socket.
 */
namespace EduPro.Client.RemoteControl
{
    public class MessageHeader
    {
        public int Length { get; set; }
        public MessageType Type { get; set; }
    }
}
