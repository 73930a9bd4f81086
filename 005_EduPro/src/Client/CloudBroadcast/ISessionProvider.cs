using TaltetraCommon;
using System.Collections.Generic;

namespace Client.CloudBroadcast
{
    public interface ISessionProvider
    {
        IEnumerable<int> GetAllTaltetraSessionIds();
    }

    public class SessionProvider : ISessionProvider
    {
        public IEnumerable<int> GetAllTaltetraSessionIds()
        {
            return clsCreateProcess.GetAllSessionIDsOfClientApps();
        }
    }
}
