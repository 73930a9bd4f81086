/*
 * Declares reading user-to-group mappings and writing them back to an encrypted file.
 */
using System.Collections.Generic;

namespace ServerApp.Reporting
{
    public interface IEncryptedUserToGroupFileAccessor
    {
        IEnumerable<UserToGroup> RetrieveUserToGroupMappings();
        void WriteUserToGroupsToEncryptedFile(IEnumerable<UserToGroup> usersToGroups);
    }
}
