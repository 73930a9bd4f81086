using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Data.Models;
using Definitions;
using log4net;

namespace ServerApp.Reporting
{
    public class UserToGroupDataSource 
    {
        private readonly IUserDataSource _userDataSource;
        private readonly Func<IEnumerable<Group>> _groupSource;
        private readonly string _importFile;
        private readonly EncryptedUserToGroupFileAccessor _encryptedFileAccessor;

        public UserToGroupDataSource(IUserDataSource userDataSource, 
                                     Func<IEnumerable<Group>> groupSource, 
                                     Func<string, string, ReadOrWrite, string> encryptedFileProvider, 
                                     string encryptedfilename, 
                                     string importFileFilename)
        {
            _userDataSource = userDataSource;
            _groupSource = groupSource;
            _importFile = importFileFilename;
            _encryptedFileAccessor = new EncryptedUserToGroupFileAccessor(encryptedFileProvider, encryptedfilename);
        }

        public IEnumerable<UserToGroup> RetrieveUserToGroups()
        {
            try
            {
                return _encryptedFileAccessor.RetrieveUserToGroupMappings();
            }
            catch (Exception e)
            {
                Log.ErrorFormat("Failed to read users to groups: {0}", e);
            }

            return new List<UserToGroup>();
        }

        public void SaveGroups(IEnumerable<UserToGroup> mappings)
        {
            try
            {
                _encryptedFileAccessor.WriteUserToGroupsToEncryptedFile(mappings);
            }
            catch (Exception e)
            {
                Log.ErrorFormat("Failed to save users to groups: {0}", e);
            }
        }

        public void ImportNewGroupMappings()
        {
            try
            {
                var original = _encryptedFileAccessor.RetrieveUserToGroupMappings().ToList();
                var newMappings = ReadNewUsersToImport().ToList();
                var updatedMappings = UpdateUserMappings(newMappings, original);
                var unmappedUsersRemoved = newMappings.Where(c => !(c is UnmappedUser)).ToList();
                var combined = updatedMappings.Union(unmappedUsersRemoved)
                                              .Where(u => u.Username != null)
                                              .Select((u, i) => new UserToGroup(i, u.Username, u.GroupId))
                                              .OrderBy(userToGroup => userToGroup.Id).ToList();
                _encryptedFileAccessor.WriteUserToGroupsToEncryptedFile(combined);
                ResetImportFile();
            }
            catch (Exception e)
            {
                Log.ErrorFormat("Failed to import users to groups: {0}", e);
            }
        }

        private static List<UserToGroup> UpdateUserMappings(List<UserToGroup> newMappings, List<UserToGroup> existingGroupMappings)
        {
            if (newMappings.Any())
            {
                //Remove any users that exist in both
                existingGroupMappings = existingGroupMappings.Where(u => !newMappings.Any(r => r.Username == u.Username)).ToList();
            }

            return existingGroupMappings;
        }

        private void ResetImportFile()
        {
            try
            {
                File.WriteAllText(_importFile, "Add new Insight user to group here. Format: username, group1, group2 ... groupn OR username to clear all group mappings");
            }
            catch (Exception)
            {
                Log.WarnFormat("Failed to reset {0} file.", _importFile);
            }
        }

        private IEnumerable<UserToGroup> ReadNewUsersToImport()
        {
            if (!File.Exists(_importFile))
                return new List<UserToGroup>();

            return File.ReadAllLines(_importFile)
                       .Where(line => line != "Add new Insight user to group here. Format: username, group1, group2 ... groupn OR username to clear all group mappings")
                       .SelectMany(FromCsv).ToList();
        }

        private IEnumerable<UserToGroup> FromCsv(string userToGroup)
        {
            var items = new List<UserToGroup>();

            var splitUser = userToGroup.Split(',');
            var foundUser = splitUser.Length == 0 ? null : _userDataSource.RetrieveUsers().ToList().FirstOrDefault(u => u.Username == splitUser[0]);
            if (foundUser == null)
            {
                Log.WarnFormat("Importing insight user to group '{0}' user was not found.", userToGroup);
                return items;
            }

            if (splitUser.Length == 1)
            {
                return new List<UserToGroup>() { new UnmappedUser(foundUser.Username)};
            }

            var groups = _groupSource().ToList();

            splitUser.Skip(1).ToList().ForEach(id =>
            {
                try
                {
                    var groupId = int.Parse(id);
                    if (groups.Any(g => g.Id == groupId))
                    {
                        items.Add(new UserToGroup(UserToGroup.UnallocatedIndex, foundUser.Username, groupId));
                    }
                    else
                    {
                        Log.WarnFormat("Importing insight user to group '{0}' group '{1}' not found.", foundUser.Username, id);
                    }
                }
                catch (Exception)
                {
                    Log.WarnFormat("Importing insight user to group '{0}' item '{1}' is invalid.", userToGroup, id);
                }
            });

            return items;
        }

        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private class EncryptedUserToGroupFileAccessor : IEncryptedUserToGroupFileAccessor
        {
            private const String IgnoredWhenReadingData = "";

            private readonly Func<string, string, ReadOrWrite, string> _encryptedFileProvider;
            private readonly string _encryptedFilename;

            public EncryptedUserToGroupFileAccessor(Func<string, string, ReadOrWrite, string> encryptedFileProvider, string encryptedFilename)
            {
                _encryptedFilename = encryptedFilename;
                _encryptedFileProvider = encryptedFileProvider;
            }


            public IEnumerable<UserToGroup> RetrieveUserToGroupMappings()
            {
                var jsonResponse = _encryptedFileProvider(_encryptedFilename, IgnoredWhenReadingData, ReadOrWrite.Read);
                if (string.IsNullOrEmpty(jsonResponse))
                    return new List<UserToGroup>();

                var users = Newtonsoft.Json.Linq.JArray.Parse(jsonResponse);
                return users.Select(UserToGroup.FromJson).ToList();
            }

            public void WriteUserToGroupsToEncryptedFile(IEnumerable<UserToGroup> usersToGroups)
            {
                var data = Newtonsoft.Json.Linq.JArray.FromObject(usersToGroups).ToString();
                _encryptedFileProvider(_encryptedFilename, data, ReadOrWrite.Write);
            }
        }
    }
}
