/*
 * Declares reading UserData records and writing them to an encrypted file.
 */
using System.Collections.Generic;

namespace ServerApp.Reporting
{
    public interface IEncryptedUserFileAccessor
    {
        IEnumerable<UserData> RetrieveUsers();
        void WriteUsersToEncryptedFile(IEnumerable<UserData> users);
    }
}
