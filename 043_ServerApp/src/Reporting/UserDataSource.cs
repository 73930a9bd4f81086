using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Definitions;
using log4net;
using Newtonsoft.Json.Linq;

namespace ServerApp.Reporting
{
    public class UserDataSource : IUserDataSource
    {
        private readonly IEncryptedUserFileAccessor _encryptedFileAccessor;

        public UserDataSource(Func<string, string, ReadOrWrite, string> encryptedFileProvider, string encryptedfilename)
        {
            _encryptedFileAccessor = new EncryptedUserFileAccessor(encryptedFileProvider, encryptedfilename);
        }


        public IEnumerable<UserData> RetrieveUsers()
        {
            try
            {
                return _encryptedFileAccessor.RetrieveUsers();
            }
            catch (Exception e)
            {
                Log.ErrorFormat("Failed to read users: {0}", e);
            }

            return new List<UserData>();
        }

        public void SaveUsers(IEnumerable<UserData> users)
        {
            try
            {
                _encryptedFileAccessor.WriteUsersToEncryptedFile(users);
            }
            catch (Exception e)
            {
                Log.ErrorFormat("Failed to import users: {0}", e);
            }
        }

        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private class EncryptedUserFileAccessor : IEncryptedUserFileAccessor
        {
            private const String IgnoredWhenReadingData = "";

            private readonly Func<string, string, ReadOrWrite, string> _encryptedFileProvider;
            private readonly string _encryptedFilename;

            public EncryptedUserFileAccessor(Func<string, string, ReadOrWrite, string> encryptedFileProvider, string encryptedFilename)
            {
                _encryptedFilename = encryptedFilename;
                _encryptedFileProvider = encryptedFileProvider;
            }


            public IEnumerable<UserData> RetrieveUsers()
            {
                var jsonResponse = _encryptedFileProvider(_encryptedFilename, IgnoredWhenReadingData, ReadOrWrite.Read);
                if (string.IsNullOrEmpty(jsonResponse))
                    return new List<UserData>();

                var users = JArray.Parse(jsonResponse);
                return users.Select(UserData.FromJson).ToList();
            }

            public void WriteUsersToEncryptedFile(IEnumerable<UserData> users)
            {
                var data = JArray.FromObject(users).ToString();
                _encryptedFileProvider(_encryptedFilename, data, ReadOrWrite.Write);
            }
        }
    }
}
