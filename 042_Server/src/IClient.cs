using System;
using ApplicationDataDLL;

namespace Server
{
    public interface IClient
    {
        int ID { get; }
        string ComputerName { get; }
        string UserName { get; }
        string UserFullName { get; }
        int SessionID { get; }
        StatusType Status { get; }
        ClientType TypeOfClient { get; }
        OperatingSystemType OperatingSystem { get; }
        string ClientVersionAsString { get; }
        DateTime LastCommunicatedAtUtc { get; }

        void SendMessageToClient(string messageName, string message);
    }
}
