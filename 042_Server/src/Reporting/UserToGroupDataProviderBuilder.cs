using System;
using System.Collections.Generic;
using Data.Models;
using Definitions;
using Server.Reporting.ResultsProviders;

namespace Server.Reporting
{
    public class UserDataProviderBuilder
    {
        private readonly Func<String, String, ReadOrWrite, String> _existingUserSource;
        private readonly String _existingUserFile;
        private readonly String _newUserImportFile;

        public UserDataProviderBuilder(
            Func<String, String, ReadOrWrite, String> existingUserSource,
            String existingUserFile,
            String newUserImportFile
            )
        {
            _existingUserSource = existingUserSource;
            _existingUserFile = existingUserFile;
            _newUserImportFile = newUserImportFile;
        }

        public UserDataProvider Build()
        {
            return new UserDataProvider(BuildSource());
        }

        public ServerApp.Reporting.UserDataSource BuildSource()
        {
            return new ServerApp.Reporting.UserDataSource(_existingUserSource, _existingUserFile);
        }
    }

    public class UserToGroupDataProviderBuilder
    {
        private readonly ServerApp.Reporting.IUserDataSource _userDataSource;
        private readonly Func<IEnumerable<Group>> _groupSource;
        private readonly Func<String, String, ReadOrWrite, String> _existingUserToGroupSource;
        private readonly String _existingUserToGroupFile;
        private readonly String _existingUserToGroupImportFile;

        public UserToGroupDataProviderBuilder(
            ServerApp.Reporting.IUserDataSource userDataSource,
            Func<IEnumerable<Group>> groupSource,
            Func<String, String, ReadOrWrite, String> existingUserToGroupSource,
            String existingUserToGroupFile,
            String existingUserToGroupImportFile
            )
        {
            _userDataSource = userDataSource;
            _groupSource = groupSource;
            _existingUserToGroupSource = existingUserToGroupSource;
            _existingUserToGroupFile = existingUserToGroupFile;
            _existingUserToGroupImportFile = existingUserToGroupImportFile;
        }

        public UserToGroupDataProvider Build()
        {
            return new UserToGroupDataProvider(
                new ServerApp.Reporting.UserToGroupDataSource(
                    _userDataSource,
                    _groupSource,
                    _existingUserToGroupSource,
                    _existingUserToGroupFile,
                    _existingUserToGroupImportFile
                    )
                );
        }
    }
}
