/*
 * Declares a store that loads and saves collections of UserData.
 */
using System.Collections.Generic;

namespace ServerApp.Reporting
{
    public interface IUserDataSource
    {
        IEnumerable<UserData> RetrieveUsers();
        void SaveUsers(IEnumerable<UserData> users);
    }
}
