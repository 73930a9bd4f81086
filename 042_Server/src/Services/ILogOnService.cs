using Server.Controllers;
using SharedDataModels.RemoteLogon;

namespace Server.Services
{
    public interface ILogOnService
    {
        void LogOn(ClientDetails client, LogonParameters args);
    }
}
