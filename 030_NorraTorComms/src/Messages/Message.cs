namespace NorraTor.Comms.Messages
{
    internal class Message
    {
        public string Command { get; }
        public string Payload { get; }
        public bool IsProxy { get; }

        public Message(string command, string payload, bool isProxy)
        {
            Command = command;
            Payload = payload;
            IsProxy = isProxy;
        }
    }
}
