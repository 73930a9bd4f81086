using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using ApplicationDataDLL;
using ConnectionServiceClient;
using ConnectionServiceClient.Services;
using Definitions;
using DorsaTra;
using ExamData;
using GarneRo.Core;
using GarneRo.Core.Stats;
using log4net;
using MsmProfiles;
using Newtonsoft.Json.Linq;
using Server;
using Server.CleverService;
using Server.ClientRequests;
using Server.Controllers;
using Server.Controllers.Stats;
using Server.Data;
using Server.DataExtraction;
using Server.ModelConverters;
using Server.Reporting;
using Server.Reporting.ResultsProviders;
using Server.ServerEventing;
using Server.Services;
using Server.Services.GroupServices;
using Server.Services.Stats;
using Server.Services.Stats.DeviceHistory;
using ServerExam;
using TaltetraCommon;

namespace CyviVik
{
    /// <summary>
    /// The server: its application data, its clients, the dispatch of their messages, the controllers that the
    /// connection service and the web endpoint reach, and the background work that runs while it is started.
    /// </summary>
    public class TaltetraServer
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private const int LogsMaximumLifetimeInDays = 90;
        private const int EventChunkSize = 30000;
        private static readonly string ConfigFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config.json");

        private readonly string _securityKey = Convert.ToBase64String(Guid.NewGuid().ToByteArray().Concat(Guid.NewGuid().ToByteArray()).ToArray());
        private AccessProxy _accessProxy;
        private ILessonExpirer _lessonExpirer;
        private ServerShell _examShell;
        private ServerEventDispatcher _eventDispatcher;
        private Configuration _connectionConfiguration;
        private CloudConnectorWatchdog _connectionWatchdog;
        private Server.Email.EmailAlerts _emailAlerts;
        private InsightReporting _reporting;
        private string _config;

        public clsApplicationData ApplicationData { get; private set; }

        public Clients Clients { get; } = new Clients();

        public ServerMessageHandler MessageHandler { get; private set; }

        public ClientListener ClientListener { get; private set; }

        public void StartNow(string serviceName, IWebApi webApi)
        {
            Log.InfoFormat("{0}: starting the server", serviceName);
            _config = File.Exists(ConfigFile) ? File.ReadAllText(ConfigFile) : null;
            ApplicationData = new clsApplicationData();
            var settings = ApplicationData.TaltetraSettings;
            var groups = ApplicationData.Groups;
            // the built-in groups that 042's ManageController fills by name, under the GUIDs that ClientController and the lessons find them by
            foreach (var builtIn in new[] { Tuple.Create(BuiltInGroups.LockedScreensUsers, "Screens Locked"), Tuple.Create(BuiltInGroups.LockedScreensComputers, "Screens Locked (COMPUTER)"),
                Tuple.Create(BuiltInGroups.InternetDisabledUsers, "Internet Banned"), Tuple.Create(BuiltInGroups.InternetDisabledComputers, "Internet Banned (COMPUTER)") }
                .Where(b => groups.GroupFromGuid(clsBuiltInGroupGUIDS.GetBuiltInGroupGuid(b.Item1)) == null))
                groups.Add(new clsGroup { GroupNameAndType = { GroupGUID = clsBuiltInGroupGUIDS.GetBuiltInGroupGuid(builtIn.Item1), GroupName = builtIn.Item2,
                    GroupType = builtIn.Item2.EndsWith("(COMPUTER)") ? GroupType.BuiltInComputerGroup : GroupType.BuiltInUserGroup } });
            if (groups.ChangesNeedSaving)
                groups.SaveChanges();
            if (!string.IsNullOrEmpty(settings.LogFileLocation))
            {
                // the nightly backup's expiry: the logs' lifetime and folder (the server keeps no index of video recordings)
                _accessProxy = new AccessProxy { LogRetentionProvider = () => LogsMaximumLifetimeInDays, LogPathProvider = () => settings.LogFileLocation, RefreshVideoRecordingsIndexProvider = () => { } };
                _accessProxy.DALStartup(settings.LogFileLocation);
            }

            MessageHandler = new ServerMessageHandler(Clients);
            var clientsInGroups = new ClientsInGroupsProvider(Clients, groups);
            var accessRights = new AccessRightsService(settings.ConsoleAccessRights, groups, settings, clientsInGroups);
            var userSearch = new ConsoleUserSearch(settings.ConsoleAccessRights, settings);
            var requestContextBuilder = new RequestContextBuilder(userSearch);
            var auditLogger = new CloudActionLoggerService(MessageHandler);
            var lessonsService = new LessonsService(groups, settings);
            _lessonExpirer = new LessonExpirer(ApplicationData.Policies, MessageHandler, lessonsService, new PolicyToGroupFinder(groups), groups, auditLogger, Clients, settings);
            _eventDispatcher = new ServerEventDispatcher(ApplicationData.Licence.ActivationCode);
            Action<IEnumerable<string>> lessonStarted = null, lessonEnded = null;
            LessonEvents.RegisterLessonStarted(_eventDispatcher, ref lessonStarted);
            LessonEvents.RegisterLessonEnded(_eventDispatcher, ref lessonEnded);
            lessonsService.LessonStarted = lessonStarted;
            lessonsService.LessonEnded = lessonEnded;
            Action<IEnumerable<IClient>> clientStatusChanged = null;
            ClientEvents.Register(_eventDispatcher, ref clientStatusChanged);
            Action<IEnumerable<GroupsWithClients>> builtInGroupsChanged = null;
            _eventDispatcher.RegisterBuiltInGroupsEventPipelines(clientsInGroups, ref builtInGroupsChanged);
            Action<clsGroup> groupChanged = g => builtInGroupsChanged(new[] { new GroupsWithClients { Group = g, Clients = clientsInGroups.GroupClients(g).ToList() } });
            var policies = ApplicationData.Policies;
            var clientChannel = new ClientChannel(MessageHandler);
            var groupSettings = new AppliedGroupPolicyCalculator(groups, policies);
            var groupPolicyService = new GroupPolicyService(groupSettings, clientsInGroups);
            var sisImportService = new SisImportService();
            var injector = new GroupsInjector(AddGroups, rights => { rights.ToList().ForEach(settings.ConsoleAccessRights.AddAccessRight); ApplicationData.SaveSettings(); }, RemoveGroups,
                (name, members, who) => ConsoleCommandsMessageHandler.ChangeGroup(ApplicationData.Groups, name, g => ConsoleCommandsMessageHandler.RemoveMembers(g, members), groupChanged),
                (name, members, who) => ConsoleCommandsMessageHandler.ChangeGroup(ApplicationData.Groups, name, g => g.GroupMembers.AddRange(members), groupChanged), "server");
            var sisConfiguration = new CleverConfigurationPersister(modLockFile.ReadOrWriteEncryptedTextFile, CleverService.EncryptedFilename, sisImportService);
            var groupAccessService = new GroupAccessService(injector, userSearch, sisConfiguration, () => settings.ConsoleAccessRights.CopyOfConsoleAccessRightsList);
            var groupNamingService = new GroupNamingService(groups);
            var groupsBuilder = new ClsGroupsBuilder(ApplicationData);
            var groupCreationService = new GroupCreationService(groups, groupsBuilder, injector, groupAccessService, groupNamingService);
            var groupDeletionService = new GroupDeletionService(groups, injector);
            var googleClassroom = new GoogleClassroomController(settings);
            var clientStats = new ClientStatsMessageHandler(MessageHandler);
            var deviceStorage = new DeviceStorageService();
            clientStats.RegisterConsumer(typeof(DriveStats), deviceStorage);
            var logFolder = string.IsNullOrEmpty(settings.LogFileLocation) ? ApplicationData.DataFolder : settings.LogFileLocation;
            var inventoryStore = new InventoryStore(Path.Combine(logFolder, "Inventory"), Clients);
            var deviceStats = new DeviceStatsAggregator(new IDeviceStatsProvider[] { deviceStorage, new InventoryStatsProvider(inventoryStore) });
            var logDatabases = new DatabaseBuilder(new ConnectionStrings(logFolder));
            var captureDatabases = new global::Data.DatabaseAggregator(DataSourcesBuilder.Databases(logDatabases));
            var logGroups = new global::Data.Core.Services.GroupService(logDatabases.GetGroupsDatabase());
            var time = new GarneRo.Core.TimeProvider();
            var deviceHistory = new DeviceHistoryProvider(new DeviceHistoryStore(Path.Combine(logFolder, "ComputerLoggingV2"), Clients, File.Exists, File.ReadAllLines),
                new DeviceHistorySanatizer(TimeZoneInfo.Local), TimeZoneInfo.Local);
            var settingsRetriever = new TaltetraSettingsRetriever(() => ApplicationData.TaltetraSettings);
            var lockedSettings = new HashSet<string>();
            var profileApplicator = new ProfileApplicator(new ISettingsHandler[] { new NamedPipeHandler(MessageHandler.ExecuteConsoleCommand, settingsRetriever) },
                new SettingsProtector(lockedSettings.UnionWith, () => lockedSettings.ToList()));
            var extractionSources = GetDataSources();
            var dataExtraction = new DataExtractionService(
                new DataExtractionApiService(ApplicationData.Licence.ActivationCode, new Server.DataExtraction.HttpClientWrapper(), _config != null
                    ? JsonConfiguration.Parse<Server.Models.DataExtractionConfiguration>(_config, "data_extraction") : new Server.Models.DataExtractionConfiguration()),
                new ReportingDataProvider(new ResultsProviderFactory(new Dictionary<string, IResultsProvider>
                {
                    ["captures"] = new DataExtractionCaptureDataProvider(extractionSources == null ? null : (Func<IEnumerable<global::Data.PseudoModels.Capture>>)extractionSources.GetCaptures),
                    ["delete_logs"] = new DataExtractionDeleteLogsDataProvider(extractionSources == null ? null : (Func<IEnumerable<global::Data.Models.DeleteLog>>)extractionSources.GetDeleteLogs)
                }), null));
            var controllers = new List<object>
            {
                new GroupDataController(groups, settings, clientsInGroups, accessRights),
                new LessonsController(_lessonExpirer, groups, accessRights, auditLogger, lessonsService),
                new AllowedWebsitesController(groups, policies, accessRights, auditLogger, MessageHandler, _lessonExpirer, lessonsService),
                new ClientController(Clients, groups, clientsInGroups, accessRights),
                googleClassroom,
                new GroupActionController(accessRights, settings, new ActionPolicyItemService(MessageHandler, accessRights, groups, policies)),
                new GroupManagementController(accessRights, groupCreationService,
                    new GroupSyncService(groups, groupsBuilder, groupCreationService, groupAccessService, groupNamingService, groupDeletionService), groupDeletionService, googleClassroom),
                new GroupPoliciesController(groups, policies, accessRights, new FilterOutManagedPoliciesThatAreEnabledOnEntireNetwork(
                    () => groups.FirstOrDefault(g => g.GroupNameAndType.GroupType == GroupType.EntireNetwork)?.GroupPolicies ?? new List<clsGroupPolicy>())),
                new LegacyClientController(Clients, clientChannel, groupPolicyService, accessRights),
                new LogOnController(new LogOnService(MessageHandler), accessRights),
                new ManageController(MessageHandler, new TimeCalculator(), settings, accessRights, new SendMessageService(MessageHandler, Clients, new RichTextConverter()),
                    auditLogger, groups, new ADAccess(), Clients, lessonsService),
                new PeerConnectionController(Clients, clientChannel, accessRights),
                new PoliciesController(new PoliciesService(ApplicationData)),
                new SensitiveUsersController(settings, ApplicationData.SaveSettings),
                new ServerDetailsController(ApplicationData),
                new ServerEventsController(_eventDispatcher, accessRights),
                new ThumbnailController(Clients, clientChannel, groupPolicyService, accessRights, ApplicationData),
                new ClientStatsController(Clients),
                new DeviceController(accessRights, deviceStats),
                new GroupStatsController(groups),
                new LicenseStatsController(ApplicationData, Clients, new ClientLicensing(() => ApplicationData.Licence, Clients)),
                new CaptureStatsController(new CaptureAggregatorService(captureDatabases, accessRights, logGroups, time, new ServerDetailsService(ApplicationData.Licence.ActivationCode))),
                new UserController(new UserAggregatorService(accessRights, captureDatabases, logGroups)),
                new DeviceStatsController(deviceStorage, accessRights, deviceStats, time, Clients,
                    new ClientsWithLogonTrailProvider(accessRights, new CachingDeviceLastInUseProvider(new DeviceLastInUseProvider(deviceHistory, time), time))),
                new DeviceHistoryController(accessRights, deviceHistory),
                new DataExtractionController(dataExtraction),
                new ServerSettingsController(settingsRetriever, (profile, scheme) =>
                {
                    var result = profileApplicator.ApplyProfile(profile, scheme);
                    return result.Success ? ConnectionServiceClient.ApiResponse.Successful(null, result.Description) : ConnectionServiceClient.ApiResponse.Failure(result.Description);
                }),
                new BlockedWebsitesController(groups, policies, accessRights, auditLogger, MessageHandler, _lessonExpirer, lessonsService)
            };

            MessageHandler.Register(new ApplicationDataMessageHandler(ApplicationData));
            MessageHandler.Register(new ConsoleSettingsMessageHandler(ApplicationData));
            MessageHandler.Register(new ConsoleCommandsMessageHandler(ApplicationData, MessageHandler, Clients, () => _reporting, groupChanged));
            MessageHandler.Register(new InformationService(ActiveClientKeys, SendMessageToAllClients, SendMessageToClient, GetDataSources));
            MessageHandler.Register(sisImportService);
            MessageHandler.Register(new CleverMessageRouter(new CleverService(new CleverClientProvider(), sisConfiguration, injector,
                new RemoteDistrictAppTokenProvider(LicenceServerUri(), WebRequest.Create, () => ApplicationData.Licence.ActivationCode),
                () => groups.CopyOfGroupList, () => settings.ConsoleAccessRights.CopyOfConsoleAccessRightsList, sisImportService)));
            clientStats.RegisterWithMessageHandler();
            MessageHandler.Register(new ClientLogsMessageHandler(Clients, ApplicationData, clientsInGroups, groupSettings, () => _accessProxy, () => _emailAlerts));
            _examShell = new ServerShell();
            foreach (var command in ExamCommandNames())
                MessageHandler.RegisterClientMessageHandler(command, ClientAuthLevel.Console, p => p.ReturnData = _examShell.ExamCommand(string.IsNullOrEmpty(p.TheData) ? command : command + "@" + p.TheData));

            StartConnectionServiceClient(settings, userSearch, requestContextBuilder, controllers);
            webApi?.WrapConnectionServiceApiControllersWithWebApis(controllers, requestContextBuilder, accessRights);
            _lessonExpirer.StartThread();
            _emailAlerts = new Server.Email.EmailAlerts(AppDomain.CurrentDomain.BaseDirectory, settings.EmailsServerSettings);
            _reporting = new InsightReporting(ApplicationData.DataFolder, ConfigFile, () => ApplicationData.Licence, GetDataSources());
            _reporting.Start();
            ClientListener = new ClientListener(MessageHandler, Clients, _config != null ? JObject.Parse(_config)["client_listener"] : null, clientStatusChanged);
            ClientListener.Start();
        }

        public void StopNow()
        {
            Log.Info("Stopping the server");
            ClientListener?.Stop();
            _lessonExpirer?.StopThread();
            _reporting?.Dispose();
            _emailAlerts?.Dispose();
            DisconnectFromConnectionService();
            _connectionWatchdog?.TimerCallback(null);
            if (_examShell != null)
            {
                _examShell.ForceSave();
                ((IDisposable)_examShell).Dispose();
            }
        }

        public void ToggleConnectionServiceClient()
        {
            if (string.IsNullOrEmpty(_connectionConfiguration?.LicenseKey))
            {
                Log.Warn("No licence key: the server does not connect to the connection service");
                return;
            }
            _connectionWatchdog.ConnectIfRequired();
        }

        public void DisconnectFromConnectionService()
        {
            _connectionWatchdog?.DisconnectIfRequired();
        }

        private void StartConnectionServiceClient(clsTaltetraSettings settings, IConsoleUserSearch userSearch, RequestContextBuilder requestContextBuilder, List<object> controllers)
        {
            _connectionConfiguration = _config != null ? JsonConfiguration.Parse<Configuration>(_config, "connection_service") : new Configuration();
            _connectionConfiguration.LicenseKey = ApplicationData.Licence.ActivationCode;
            _connectionConfiguration.Version = ApplicationData.ApplicationVersionForDisplay;

            var rights = settings.ConsoleAccessRights;
            var tokens = new UserAccessTokenService(() => _connectionConfiguration.LicenseKey, () => _securityKey, Encrypt, Decrypt, new GarneRo.Core.TimeProvider(),
                (user, permission) => CanUseLogViewer(rights, user, permission), userSearch);
            var gateKeeper = new ConsoleGateKeeper(() => rights.EveryonHasFullAccess, user => rights.GetAccessRightForEntity(user) != null);
            var boundRoutes = new BoundRoutesService();
            var bindings = new RequestBindings(tokens, gateKeeper, boundRoutes, requestContextBuilder, _connectionConfiguration);
            controllers.Add(new BoundRoutesController(boundRoutes));
            controllers.Add(new UserAccessController(tokens, gateKeeper));
            controllers.ForEach(c => bindings.ImportRoutes(c));
            ICloudConnectorFactory factory = _connectionConfiguration.MtaEnabled
                ? (ICloudConnectorFactory)new MtaCloudConnectorFactory(_connectionConfiguration, tokens, gateKeeper, requestContextBuilder, controllers, new List<RouteBinding>(),
                    boundRoutes, ApplicationData, rights, () => _connectionConfiguration.LicenseKey)
                : new CloudConnectorFactory(_connectionConfiguration, bindings, () => _connectionConfiguration.LicenseKey,
                new ServerEventMessageBuilder(new Compressor(), new ConnectionServiceClient.JsonSerializer(), EventChunkSize, new MessageIdProvider()),
                () => ApplicationData.Licence.ValidLicence);
            _connectionWatchdog = new CloudConnectorWatchdog(bindings, factory, _eventDispatcher.UseEventChannel);
        }

        private void AddGroups(IEnumerable<clsGroup> added, string data, string who)
        {
            var groups = ApplicationData.Groups;
            var policies = ApplicationData.Policies;
            foreach (var group in added)
            {
                var existing = groups.GroupFromGuid(group.GroupNameAndType.GroupGUID);
                if (existing != null)
                    groups.Remove(existing);
                groups.Add(group);
                foreach (var name in DefaultPolicies.Names(group.Name).Intersect(group.GroupPolicies.Select(p => p.PolicyName)).Where(n => policies.FindPolicy(n) == null))
                    policies.Add(new clsPolicy { PolicyName = name });
            }
            groups.SaveChanges();
            policies.SaveChanges();
        }

        private void RemoveGroups(IEnumerable<string> groupGuids, string who)
        {
            var groups = ApplicationData.Groups;
            foreach (var group in groupGuids.Select(groups.GroupFromGuid).Where(g => g != null).ToList())
                groups.Remove(group);
            groups.SaveChanges();
        }

        private string LicenceServerUri()
        {
            return (_config != null ? (string)JObject.Parse(_config)["licence_server"]?["Url"] : null) ?? "http://127.0.0.1";
        }

        private static bool CanUseLogViewer(clsConsoleAccessRights rights, string user, FeaturePermission permission)
        {
            var right = rights.GetAccessRightForEntity(user);
            return right != null && (permission == FeaturePermission.LogViewerRead || permission == FeaturePermission.LogViewerFullAccess ? right.CanUseLogViewer != 0 : right.FullAccess);
        }

        private IEnumerable<ClientKey> ActiveClientKeys()
        {
            return Clients.ClientList.Where(c => c.Status == StatusType.Online).Select(c => new ClientKey(c.ID, c.SessionID));
        }

        private void SendMessageToAllClients(string command, Func<OperatingSystemType, bool> isWanted)
        {
            foreach (var client in Clients.ClientList.Where(c => isWanted(c.OperatingSystem)))
                client.SendMessageToClient(command, "");
        }

        private void SendMessageToClient(int clientId, string command, string data)
        {
            Clients.GetClientById(clientId)?.SendMessageToClient(command, data);
        }

        private DataSources GetDataSources()
        {
            var logFileLocation = ApplicationData.TaltetraSettings.LogFileLocation;
            if (string.IsNullOrEmpty(logFileLocation))
                return null;
            return DataSourcesBuilder.Build(logFileLocation, TimeSpan.FromDays(LogsMaximumLifetimeInDays), new TransformFactory(), new NullLastIdService(),
                new StreamableDataSourceConfig(), new FileSourceStatusService(), () => true);
        }

        private static IEnumerable<string> ExamCommandNames()
        {
            return typeof(ExamCommands).GetFields(BindingFlags.Public | BindingFlags.Static)
                .Where(f => f.IsLiteral && f.Name.StartsWith("CMD_")).Select(f => (string)f.GetValue(null));
        }

        private static string Encrypt(string data, string key)
        {
            using (var aes = CreateAes(key))
            using (var encryptor = aes.CreateEncryptor())
            {
                var plain = Encoding.UTF8.GetBytes(data);
                return Convert.ToBase64String(aes.IV.Concat(encryptor.TransformFinalBlock(plain, 0, plain.Length)).ToArray());
            }
        }

        private static string Decrypt(string data, string key)
        {
            var bytes = Convert.FromBase64String(data);
            using (var aes = CreateAes(key))
            {
                aes.IV = bytes.Take(16).ToArray();
                using (var decryptor = aes.CreateDecryptor())
                    return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(bytes, 16, bytes.Length - 16));
            }
        }

        private static Aes CreateAes(string key)
        {
            var aes = Aes.Create();
            using (var sha = SHA256.Create())
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key));
            return aes;
        }
    }
}
