/*
 * Manages the server app's broker settings, client certificate and user and group data. Broker
 * settings are read from and written to a JSON file as a ServerAppConfigurationSettings object,
 * while users, groups and their links pass through to data sources built in the constructor.
 * Certificate handling checks a chosen file, copies it into a Data folder under the application
 * base directory, and reports its new location and password to the server. Every server call goes
 * through IServerAppAdapter.SendMessageToServer as a command name ended by CmdTag, followed by any
 * parameters separated by ParamTag.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using ApplicationDataDLL;
using Data.Core.Services;
using Data.Models;
using log4net;
using Newtonsoft.Json;
using ServerApp.Reporting;

namespace ServerApp
{
    public class InsightConfiguration
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly string _brokerConfigurationFile;
        /// <summary>
        /// Destination folder for copied certificates; CertificatePathOnServer joins it with the
        /// certificate's file name.
        /// </summary>
        private readonly string _certificateDirectoryOnServer = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"Data");
        private readonly IServerAppAdapter _appAdapter;
        /// <summary>
        /// Holds defaults until LoadBrokerSettings replaces the whole object, and is reset to
        /// defaults again if loading fails.
        /// </summary>
        private ServerAppConfigurationSettings _configuration = new ServerAppConfigurationSettings();
        private const bool SendOnce = false;


        // For splitting the command and its parameters.
        private const char CmdTag = (char)(2);
        /// <summary>
        /// A message is NAME + CmdTag + parameters joined by ParamTag; the status reply is split on
        /// ParamTag the same way.
        /// </summary>
        private const char ParamTag = (char)(1); 

        private readonly UserDataSource _userDataSource=null;
        private readonly GroupService _groupsSource = null;
        private readonly UserToGroupDataSource _usersToGroupSource = null;

        /// <summary>
        /// With no path given, settings live in config.json beside the application binaries.
        /// </summary>
        public InsightConfiguration(IServerAppAdapter appAdapter) : this(appAdapter, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"config.json"))
        {
        }

        public InsightConfiguration(IServerAppAdapter appAdapter, string configPath)
        {
            _brokerConfigurationFile = configPath;
            _appAdapter = appAdapter;
            _userDataSource=DataProviders.BuildUserDataSource();
            _usersToGroupSource=DataProviders.BuildUserToGroupDataSource();
            // The group source is the only data source that receives the adapter's log file
            // location.
            _groupsSource = DataProviders.BuildGroupSource(_appAdapter.TaltetraSettings.LogFileLocation);


            // Empty strings mean no certificate is configured; the two Available properties test
            // for exactly this.
            CertificatePath = "";
            CertificatePassword = "";
        }


        public string CertificatePath { get; private set; }
        public string CertificatePassword { get; private set; }

        /// <summary>
        /// Only the file name is kept, so a CertificatePath of C:\certs\client.pfx maps to &lt;base
        /// directory&gt;\Data\client.pfx; empty when no path is set.
        /// </summary>
        public string CertificatePathOnServer
        {
            get
            {
                if (!CertificatePathAvailable)
                {
                    return string.Empty;
                }

                var localCertificateFile = new FileInfo(CertificatePath);
                return Path.Combine(_certificateDirectoryOnServer, localCertificateFile.Name);
            }
        }

        private bool CertificatePathAvailable => !string.IsNullOrEmpty(CertificatePath);

        private bool CertificatePasswordAvailable => !string.IsNullOrEmpty(CertificatePassword);

        public BrokerConfiguration BrokerConfiguration => _configuration.BrokerConfiguration;

        public IEnumerable<UserData> InsightUserList => _userDataSource.RetrieveUsers();

        /// <summary>
        /// ToList takes a snapshot, but each property read queries the source again.
        /// </summary>
        public IEnumerable<Group> GroupsList => _groupsSource.GetAllGroups().ToList();

        public IEnumerable<UserToGroup> UsersToGroups => _usersToGroupSource.RetrieveUserToGroups().ToList();

        public string ConfiguredBrokerAddress => $@"https://{_configuration.BrokerConfiguration.Address}:{_configuration.BrokerConfiguration.HubPort}";

        public void LoadCertificateCredentials(ClientCertificateInfo certificateInfo)
        {
            // True when a certificate name is given but no file exists at it; then both values are
            // cleared and the empty credentials are sent to the server instead of being loaded.
            if (IsStoredCertificateAvailable(certificateInfo))
            { // a new config file is being used, remove any stored credentials
                RemoveCertificateSettings();
                return;
            }

            CertificatePath = certificateInfo.CertificateName;
            CertificatePassword = certificateInfo.Password;
        }

        public void LoadBrokerSettings()
        {
            try
            {
                var jsonString = File.ReadAllText(_brokerConfigurationFile);

                // A file that deserializes to null still leaves a non-null settings object.
                _configuration = JsonConvert.DeserializeObject<ServerAppConfigurationSettings>(jsonString) ??
                                 new ServerAppConfigurationSettings();
            }
            catch (Exception ex)
            {
                // Any read or parse failure, including a missing file, is logged and falls back to
                // defaults rather than propagating.
                Log.Error("LoadBrokerSettings: ", ex);
                Log.Warn("Could not load Insight configuration. Reset to default configuration");
                _configuration = new ServerAppConfigurationSettings();
            }
        }

        public void SaveBrokerConfiguration(BrokerConfiguration brokerConfiguration)
        {
            // The in-memory settings change before the write, so if writing fails memory holds the
            // new values while the file keeps the old ones.
            _configuration.BrokerConfiguration = brokerConfiguration;

            try
            {
                var jsonString = JsonConvert.SerializeObject(_configuration, Formatting.Indented);
                File.WriteAllText(_brokerConfigurationFile, jsonString);
            }
            catch (Exception ex)
            {
                Log.Error("SaveBrokerConfiguration: ", ex);
                // The original exception is only logged; callers get a
                // BrokerConfigurationException without it as inner exception.
                throw new BrokerConfigurationException("Could not save broker configuration");
            }
        }

        public bool GetIsInsightLicensed()
        {
            // All the commands are part of TaltetraServer app because we communicate with the server via SendMessageToServer() 
            // The "Server" term below means Taltetra Server. 

            var msg = $@"IS_INSIGHT_LICENCED{CmdTag}"; //Instruction to Server 
            // Only the exact reply "true" counts; any other text or a null reply means unlicensed.
            var isLicensed = _appAdapter.SendMessageToServer(msg) == "true";
            return isLicensed;
        }

        public ConnectionStatus GetDataBrokerClientStatus()
        {
            // All the commands are part of TaltetraServer app because we communicate with the server via SendMessageToServer() 
            // The "Server" term below means Taltetra Server. 

            var msg = $@"GET_DATABROKERCLIENT_STATUS{CmdTag}"; //Instruction to Server 
            var result = _appAdapter.SendMessageToServer(msg);
            // A null reply becomes an empty array so it falls into the BadResponse branch below.
            var rv = result?.Split(ParamTag) ?? new string[0];
            // A valid reply has exactly two parts, status then description; anything else maps to
            // a BadResponse status with the phrase for "Not connected".
            if (rv.Length != 2)
            {
                return new ConnectionStatus("BadResponse", _appAdapter.GetPhrase("Not connected"));
            }

            return new ConnectionStatus(rv[0], rv[1]);
        }

        private static bool IsStoredCertificateAvailable(ClientCertificateInfo certificateInfo)
        {
            // True only for a non-empty name whose file is missing on this machine.
            return !string.IsNullOrEmpty(certificateInfo.CertificateName) && !File.Exists(certificateInfo.CertificateName);
        }

        private void RemoveCertificateSettings()
        {
            CertificatePath = "";
            CertificatePassword = "";
            // Sends the now empty path and password to the server, so its stored credentials are
            // cleared too.
            SaveCredentials();
        }

        public void LoadUserData()
        {
            // The retrieved users are discarded here; InsightUserList queries the source again on
            // each read.
            _userDataSource.RetrieveUsers();
        }

        public void SaveUsers(IEnumerable<UserData> userData)
        {
            _userDataSource.SaveUsers(userData);
        }

        public void SaveUsersToGroups(IEnumerable<UserToGroup> usersToGroups)
        {
            _usersToGroupSource.SaveGroups(usersToGroups);
        }

        public bool TrySaveCertificate(string path, string password)
        {
            // Empty input throws rather than returning false, so callers must handle
            // CertificateErrorException.
            if (string.IsNullOrEmpty(path) || string.IsNullOrEmpty(password))
            {
                throw new CertificateErrorException("Invalid certificate configuration");
            }

            if (!IsValidCertificateDetails(path, password))
            {
                return false;
            }

            // Set before saving because CopyCertificate reads CertificatePath as the copy source.
            CertificatePath = path;
            CertificatePassword = password;

            if (CertificatePathAvailable && CertificatePasswordAvailable)
            {
                SaveCertificate();
                return true;
            }

            return false;
        }

        /// <summary>
        /// Order matters: copying and sending credentials use the original path, and only
        /// afterwards is CertificatePath switched to the server copy; switching first would make
        /// CopyCertificate see equal paths and skip the copy.
        /// </summary>
        private void SaveCertificate()
        {
            CopyCertificateToEdPro();
            UpdateCertificatePath();
        }

        private bool IsValidCertificateDetails(string certificatePath, string certificatePassword)
        {
            // Returns true or throws; a missing file throws before any load is attempted.
            if (!File.Exists(certificatePath))
            {
                throw new CertificateErrorException("Cannot find certificate");
            }
            try
            {
                // MachineKeySet loads any private key into the machine key store instead of the
                // user profile.
                using (var certificate = new X509Certificate2(certificatePath, certificatePassword, X509KeyStorageFlags.MachineKeySet))
                {
                    Log.InfoFormat("Loaded: {0}", certificate.SubjectName.Name);
                    if (certificate.IssuerName.Name != @"CN=DataBrokerCA")
                    {
                        var msg = @"Invalid certificate name: " + certificate.IssuerName.Name;
                        Log.ErrorFormat(msg);
                        // This exception is caught by the handler below, so callers receive the
                        // generic load-failure exception with this one as its inner exception.
                        throw new CertificateErrorException(msg);
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                Log.Error("SaveCertificate " + certificatePath + ": ", ex);
                throw new CertificateErrorException("Failed to load certificate. Check file path and password", ex);
            }
        }

        private void CopyCertificateToEdPro()
        {
            CopyCertificate();
            SaveCredentials();
        }

        private void CopyCertificate()
        {
            // When the certificate is already in the Data folder, the source and destination match
            // and nothing is copied.
            if (CertificatePath == CertificatePathOnServer) // no need to copy
            {
                return;
            }

            try
            {
                var fi = new FileInfo(CertificatePath);
                // Overwrites any existing file of the same name in the Data folder.
                File.Copy(fi.FullName, CertificatePathOnServer, true);
                Log.InfoFormat("Copied '{0}' to TaltetraServer Data folder", fi.FullName);
            }
            catch (Exception ex)
            {
                Log.Error("CopyCertificate: ", ex);
                throw new CertificateErrorException("Error copying certificate file to Taltetra Server.\n Details: " + ex.Message);
            }
        }

        public void StartDataBrokerClient()
        {
            var msg = $@"START_DATABROKERCLIENT{CmdTag}"; //Instruction to Server 
            _appAdapter.SendMessageToServer(msg);
        }

        public void StopDataBrokerClient()
        {
            var msg = $@"STOP_DATABROKERCLIENT{CmdTag}"; //Instruction to Server 
            _appAdapter.SendMessageToServer(msg);
        }

        private void SaveCredentials()
        {
            // Sends the server-side path, not the user's original path, with the password as the
            // second parameter.
            var msg = $@"SAVE_DATABROKERCLIENT_CREDENTIALS{CmdTag}" +
                      $@"{CertificatePathOnServer}{ParamTag}{CertificatePassword}"; //Instruction to Server 
            _appAdapter.SendMessageToServer(msg);
        }

        private void UpdateCertificatePath()
        {
            // From here on CertificatePath and CertificatePathOnServer are equal, so a later save
            // skips the copy.
            CertificatePath = CertificatePathOnServer;
        }
    }

    /// <summary>
    /// Thrown when SaveBrokerConfiguration cannot write the settings file.
    /// </summary>
    public class BrokerConfigurationException : Exception
    {
        public BrokerConfigurationException(string message) : base(message)
        {
        }
    }

    /// <summary>
    /// Raised for empty input, a missing or unloadable file, an unexpected issuer, or a failed
    /// copy.
    /// </summary>
    public class CertificateErrorException : Exception
    {
        public CertificateErrorException(string message) : base(message)
        {
        }

        public CertificateErrorException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
