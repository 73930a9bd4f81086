using System;
using System.IO;
using Data;
using Data.Core.Services;
using TaltetraCommon;

namespace ServerApp.Reporting
{
    public class DataProviders
    {
        public const String GroupDatabaseLocation = @"groupData.iLogData";

        public static string GetApplicationDataPath => AppDomain.CurrentDomain.BaseDirectory;

        public static UserDataSource BuildUserDataSource()
        {
            var appData = GetApplicationDataPath;
            var encryptedFileName = Path.Combine(appData, "Data", "InsightUsers.dat");
            return new UserDataSource(modLockFile.ReadOrWriteEncryptedTextFile, encryptedFileName);
        }

        public static UserToGroupDataSource BuildUserToGroupDataSource()
        {
            var appData = GetApplicationDataPath;
            var encryptedFileName = Path.Combine(appData, "Data", "InsightUsersToGroups.dat");
            return new UserToGroupDataSource(null, null, modLockFile.ReadOrWriteEncryptedTextFile, encryptedFileName, null);
        }

        public static GroupService BuildGroupSource(string databaseBaseLocation)
        {
            var dbLocation = Path.Combine(databaseBaseLocation, GroupDatabaseLocation);
            var iLogDb = new Database(new Data.Dapper.Session($"Data Source={dbLocation};Version=3;Read Only=True;"));
            return new GroupService(iLogDb);
        }
    }
}
