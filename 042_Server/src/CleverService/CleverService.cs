/*
 * Runs student information system imports: for each school it fetches sections, students and
 * teachers through a client built from a district app token, then turns them into groups, group
 * members and access rights pushed through GroupsInjector. It also answers configuration messages
 * routed by CleverMessageRouter. An import runs StartImport, then the token lookup, then
 * ImportCleverSchools, then StopImport, and a lock-guarded flag rejects a second import while one
 * is running. The last import status is held in memory and also appended as JSON lines to a
 * history file, which is read back at construction and whenever ImportHistoryPath changes. A
 * System.Timers timer fires an import at the configured time of day and is re-armed after each
 * scheduled run.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Timers;
using System.Web;
using ApplicationDataDLL;
using log4net;
using Newtonsoft.Json;
using ServerApp;
using ServerApp.Clever;
using ServerApp.Clever.Controllers;
using ServerApp.Clever.Settings;
using Server.CleverService.Configuration;
using Clever;
using Newtonsoft.Json.Linq;
using Formatting = Newtonsoft.Json.Formatting;

namespace Server.CleverService
{
    /// <summary>
    /// Implements IMessageHandlerProvider by handing out the handlers of a CleverMessageRouter
    /// built over this instance, so routed messages call back into the public methods below.
    /// </summary>
    public class CleverService : IMessageHandlerProvider
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private static readonly string DataDirectory = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data");
        /// <summary>
        /// CommonApplicationData is a machine-wide folder, so the history file under it is the same
        /// for every user account running the server.
        /// </summary>
        private static readonly string HistoryPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Taltetra", "GarneRo", "Server");

        public static string EncryptedFilename => Path.Combine(DataDirectory, "cleverconfiguration.dat");

        /// <summary>
        /// Default history file location; assigning ImportHistoryPath replaces it and reloads the
        /// last status from the new file.
        /// </summary>
        private string _importHistoryFile = Path.Combine(HistoryPath, "cleverimporthistory.txt");
        private readonly ICleverClientProvider _cleverClientProvider;
        private readonly GroupsInjector _injector;
        private readonly IDistrictAppTokenProvider _districtAppTokenProvider;
        /// <summary>
        /// School IDs, district ID and schedule settings are cached copies of the stored
        /// configuration. The Save methods and SaveAllConfiguration refresh them, and imports,
        /// RetrieveInfo and the timer read them without going back to the persister.
        /// </summary>
        private IEnumerable<string> _schoolIds;
        private string _districtId;
        private bool _scheduledImportEnabled;
        private DateTime _scheduledImportTime;
        private Timer _scheduledImportTimer;
        /// <summary>
        /// Delegates rather than lists, so each import snapshots the groups and access rights that
        /// exist at that moment, not at construction.
        /// </summary>
        private readonly Func<IEnumerable<clsGroup>> _currentGroups;
        private readonly Func<IEnumerable<clsAccessRight2>> _currentAccessRights;
        private readonly SisImportService _importService;
        /// <summary>
        /// Bound to TeacherAccessToCleverGroupsRightsProvider in the constructor and handed to each
        /// CleverDataWrangler, which calls it whenever it needs the default extended group rights.
        /// </summary>
        private readonly Func<clsGroupsAccess.clsExtendedGroupAccessRights> _teacherAccessToCleverGroupsRightsProvider;
        /// <summary>
        /// Guards _importInProgress; StartImport, StopImport and the timer callback all take this
        /// lock before touching the flag.
        /// </summary>
        private readonly object _importInProgressLock = new object();
        private bool _importInProgress;
        /// <summary>
        /// Shared statuses returned when the history file is missing (Unknown) or cannot be read
        /// (ERROR). They are never modified, because every status change assigns a new
        /// CleverImportStatus.
        /// </summary>
        private static readonly CleverImportStatus UnknownImportStatus = new CleverImportStatus { Status = "Unknown" };
        private static readonly CleverImportStatus ErrorImportStatus = new CleverImportStatus { Status = "ERROR" };
        /// <summary>
        /// Replaced, never edited, on each status change. SetStatusToFetching carries the previous
        /// ImportTime forward, while UpdateLastImportStatus stamps the current UTC time.
        /// </summary>
        private CleverImportStatus _lastImportStatus;
        private readonly CleverMessageRouter _cleverMessageRouter;
        public ISisConfigurationPersister ConfigurationPersister { get; }

        /// <summary>
        /// The default builds the custom username map from CustomUsernameMapReader each time it is
        /// invoked. The delegate itself is passed into CleverDataOptions, so the wrangler decides
        /// when to call it. The public setter lets callers replace it.
        /// </summary>
        public Func<IReadOnlyDictionary<string, string>> BuildCustomMapping { get; set; }
            = () => { return new CustomUsernameMapBuilder(CustomUsernameMapReader.Read()).UsernameMap; };

        public CleverService(ICleverClientProvider cleverClientProvider,
            ISisConfigurationPersister configurationPersister,
            GroupsInjector injector,
            IDistrictAppTokenProvider districtAppTokenProvider,
            Func<IEnumerable<clsGroup>> currentGroups,
            Func<IEnumerable<clsAccessRight2>> currentAccessRights,
            SisImportService importService)
        {
            ConfigurationPersister = configurationPersister;
            _injector = injector;
            _cleverClientProvider = cleverClientProvider;
            _districtAppTokenProvider = districtAppTokenProvider;
            _currentGroups = currentGroups;
            _currentAccessRights = currentAccessRights;
            _importService = importService;
            _teacherAccessToCleverGroupsRightsProvider = TeacherAccessToCleverGroupsRightsProvider;
            // Each ?. guards against a missing configuration, falling back to an empty school
            // list, an empty district ID, a disabled schedule and DateTime(0).
            _schoolIds = ConfigurationPersister.RetrieveConfiguration()?.SchoolIds ?? new List<string>();
            _districtId = ConfigurationPersister.RetrieveConfiguration()?.DistrictId ?? "";
            Log.InfoFormat("Retrieved Clever school Ids: {0}", string.Join(",", _schoolIds));
            Log.InfoFormat("Retrieved Clever district Id: {0}", _districtId);

            _scheduledImportEnabled = ConfigurationPersister.RetrieveConfiguration()?.ScheduledImportEnabled ?? false;
            // DateTime(0) has a time of day of 00:00, which is the only part
            // StartScheduledImportTimer uses.
            _scheduledImportTime = ConfigurationPersister.RetrieveConfiguration()?.ScheduledImportTime ?? new DateTime(0);
            // Arms the daily timer straight away when the stored configuration enables it, so
            // scheduled imports need no further call after construction.
            SetupScheduledImport();

            _lastImportStatus = UnknownImportStatus;
            // Replaces the Unknown status with the last line of the history file. It stays Unknown
            // when no file exists, or becomes ERROR when the file cannot be parsed.
            _lastImportStatus = ReadLastImportStatus();
            // The router is built last, after all the state its handlers reach through this
            // instance has been initialised.
            _cleverMessageRouter = new CleverMessageRouter(this);
        }

        private clsGroupsAccess.clsExtendedGroupAccessRights TeacherAccessToCleverGroupsRightsProvider()
        {
            //this value is used when there is no Clever Configuration file - this allows a state a user can restore from if they break something
            return this.ConfigurationPersister.RetrieveConfiguration()?.DefaultExtendedGroupAccessRights ??
                   CleverDataWrangler.DefaultExtenedGroupAccessRights();
        }

        /// <summary>
        /// Same fallback pattern for console access rights. The persister is queried on every call,
        /// so rights saved through SaveConsoleAccessRights apply at the next import without a
        /// restart.
        /// </summary>
        private clsAccessRight2 TeacherAccessToCleverAccessRightsProvider()
        {
            return this.ConfigurationPersister.RetrieveConfiguration()?.DefaultAccessRights ??
                   CleverDataWrangler.DefaultConsoleAccessRights();
        }

        /// <summary>
        /// The setter reloads the status so GetLastImportStatus and GetLastImportTime report the
        /// new file's history immediately.
        /// </summary>
        public string ImportHistoryPath
        {
            get => _importHistoryFile;
            set
            {
                _importHistoryFile = value;
                _lastImportStatus = ReadLastImportStatus();
            }
        }

        public IDictionary<string, Func<string, string>> GetMessageHandlers()
        {
            return _cleverMessageRouter.GetMessageHandlers();
        }

        /// <summary>
        /// Message-handler overload: the argument is ignored, and null or empty entries are
        /// filtered out of the cached school IDs before importing.
        /// </summary>
        public async Task<string> CleverImport(string args)
        {
            return await CleverImport(_schoolIds.Where(s => !string.IsNullOrEmpty(s)));
        }

        public async Task<string> CleverImport(IEnumerable<string> schoolIds)
        {
            var returnMessage = "OK";

            // The import source is read here and again in GetAppToken, so both decisions use the
            // stored setting.
            var importSource = ConfigurationPersister.ReadImportSource();
            // A CSV import with missing files records an error status and returns before
            // StartImport, so the in-progress flag is never taken.
            if (importSource == SisImportOption.Csv && !ConfigurationPersister.DoCsvImportFilesExist())
            {
                Log.Error("CSV import failed. CSV files not available, check configuration");
                returnMessage = "Error: CSV import failed. CSV files not available, check configuration";
                UpdateLastImportStatus(returnMessage);
                return returnMessage;
            }

            // For CSV the requested IDs are replaced by the single ID "CSV", so LoadBuses makes
            // exactly one pass.
            if (importSource == SisImportOption.Csv)
            {
                Log.InfoFormat("CSV import configured. Use dummy CSV school id");
                schoolIds = new[] { "CSV" };
            }

            // Materialised once so the log lines and ImportCleverSchools see the same IDs, even if
            // the caller's sequence is lazy.
            var schoolIdsList = schoolIds.ToList();
            Log.InfoFormat("Preparing SIS import for school IDs: {0}", string.Join(", ", schoolIdsList));
            // When another import holds the flag, this refused attempt is still written to history
            // as a WARNING status, which becomes what GetLastImportStatus reports.
            if (!StartImport())
            {
                Log.InfoFormat("SIS import already in progress, aborting import for school IDs: {0}", string.Join(", ", schoolIdsList));
                returnMessage = "WARNING: SIS import already in progress";
                UpdateLastImportStatus(returnMessage);
                return returnMessage;
            }

            try
            {
                var appToken = GetAppToken();
                // An empty token records an error and skips building the client; the finally block
                // below still clears the flag.
                if (string.IsNullOrEmpty(appToken))
                {
                    returnMessage = "ERROR: Unable to retrieve district app token";
                    UpdateLastImportStatus(returnMessage);
                }
                else
                {
                    // "Fetching..." exists only in memory. Nothing is written to the history file
                    // until the wrangler's status or an error replaces it.
                    SetStatusToFetching();

                    Log.InfoFormat("SIS import started");
                    // On success the status is set inside ImportCleverSchools through
                    // UpdateImportStatus, and returnMessage stays "OK".
                    await ImportCleverSchools(schoolIdsList, appToken);
                    Log.InfoFormat("SIS import completed for school IDs: {0}", string.Join(", ", schoolIdsList));
                }
            }
            catch (TaskCanceledException e)
            {
                // An explicitly requested cancellation and a request timeout both surface as
                // TaskCanceledException. Checking the token separates them so each gets its own
                // status text.
                if (e.CancellationToken.IsCancellationRequested)
                {
                    Log.Error(nameof(CleverImport) + ": ", e);
                    returnMessage = "ERROR: Error importing SIS sections";
                }
                else
                {
                    //A web request sent to the CleverService failed, causing a Timeout exception. This does not trigger the CancellationToken, but it does throw a TaskCanceledException.
                    //This caused a previously successful import to incorrectly declare an error.
                    Log.Error(nameof(CleverImport) + ": exception thrown when web request timed out: ", e);
                    returnMessage = "ERROR: Error importing SIS sections, a web request timed out";
                }

                UpdateLastImportStatus(returnMessage);
            }
            catch (Exception e)
            {
                Log.Error(nameof(CleverImport) + ": ", e);
                returnMessage = "ERROR: Error importing SIS sections";
                UpdateLastImportStatus(returnMessage);
            }
            finally
            {
                // Clears the flag on every path after a successful StartImport, including
                // exceptions. Without it, every later import would be refused as already in
                // progress.
                StopImport();
            }

            return returnMessage;
        }

        private string GetAppToken()
        {
            var importSource = ConfigurationPersister.ReadImportSource();
            // CSV imports need no district token, so a fixed non-empty string is returned to pass
            // the empty-token check in CleverImport.
            if (importSource == SisImportOption.Csv)
            {
                Log.InfoFormat("Import source: CSV. Use dummy district ID");
                return "CsvToken";
            }
            return _districtAppTokenProvider.GetDistrictAppToken(_districtId);
        }

        /// <summary>
        /// Test-and-set under the lock: only the caller that changes the flag from false to true
        /// gets true.
        /// </summary>
        private bool StartImport()
        {
            lock (_importInProgressLock)
            {
                if (_importInProgress)
                {
                    return false;
                }

                _importInProgress = true;
            }

            return true;
        }

        private void StopImport()
        {
            lock (_importInProgressLock)
            {
                _importInProgress = false;
            }
        }

        /// <summary>
        /// The order matters. Current groups and rights are snapshotted before anything changes.
        /// Groups are added before rights and members that refer to them. Stale groups are then
        /// found against the pre-import snapshot, so groups added this run never count as stale.
        /// Members are removed before new ones are inserted. The status is written last, so it is
        /// reached only if nothing threw. The client is disposed when the block ends.
        /// </summary>
        private async Task ImportCleverSchools(IEnumerable<string> schoolIds, string token)
        {
            using (var client = _cleverClientProvider.BuildClient(token))
            {
                IEnumerable<string> adminUsers = GetAdminUsers();
                var currentGroups = _currentGroups().ToList();
                var currentAccessRights = _currentAccessRights().ToList();
                var dataWrangler = await BuildWrangler(schoolIds, client, currentGroups);
                IEnumerable<clsGroup> newlyImportedGroups = AddGroups(dataWrangler);
                IEnumerable<clsAccessRight2> combinedAccessRights = dataWrangler.GetCombinedAccessRights(currentAccessRights, adminUsers);
                AddAccessRights(combinedAccessRights);
                RemoveStaleGroups(newlyImportedGroups, currentGroups);
                RemoveStaleGroupMembers(dataWrangler);
                InsertNewGroupMembers(dataWrangler);
                UpdateImportStatus(dataWrangler);
            }
        }

        /// <summary>
        /// Loads every school's data before constructing the wrangler. The two access-rights
        /// providers are passed as delegates, so their defaults are read when the wrangler needs
        /// them.
        /// </summary>
        private async Task<CleverDataWrangler> BuildWrangler(IEnumerable<string> schoolIds, ICleverClient client, List<clsGroup> currentGroups)
        {
            var options = new CleverDataOptions
            {
                UsernameMappingPreference = ConfigurationPersister.RetrieveConfiguration().UsernameMappingPreference,
                CustomUserMapping = BuildCustomMapping,
            };
            
            var buses = await LoadBuses(client, schoolIds);
            
            return new CleverDataWrangler(buses,
                currentGroups,
                _teacherAccessToCleverGroupsRightsProvider,
                TeacherAccessToCleverAccessRightsProvider,
                options);
        }

        /// <summary>
        /// A configuration with no admin list yields an empty sequence instead of null.
        /// </summary>
        private IEnumerable<string> GetAdminUsers()
        {
            return ConfigurationPersister.RetrieveConfiguration().AdminUsers
                   ?? new List<string>();
        }

        /// <summary>
        /// Schools are processed one after another, with sections, students and teachers each
        /// fetched and timed in turn. An empty ID list returns an empty list without any requests.
        /// Each school produces exactly one SchoolBus.
        /// </summary>
        static async Task<IEnumerable<SchoolBus>> LoadBuses(ICleverClient client, IEnumerable<string> schoolIds)
        {
            var buses = new List<SchoolBus>();
            
            foreach (var schoolId in schoolIds)
            {
                Log.InfoFormat("Import groups for school: {0}", schoolId);

                var startTime = DateTime.UtcNow;
                var sections = (await client.GetSectionsForSchool(schoolId)).ToList();
                Log.InfoFormat("Got: {0} sections in {1} For School {2}", sections.Count, DateTime.UtcNow - startTime,
                    schoolId);
                
                startTime = DateTime.UtcNow;
                var students = (await client.GetStudentsForSchool(schoolId)).ToList();
                Log.InfoFormat("Got: {0} students in {1} For School {2}", students.Count, DateTime.UtcNow - startTime, schoolId);
                
                startTime = DateTime.UtcNow;
                var teachers = (await client.GetTeachersForSchool(schoolId)).ToList();
                Log.InfoFormat("Got: {0} teachers in {1} For School {2}", teachers.Count, DateTime.UtcNow - startTime, schoolId);

                // Any teacher referenced by a section but absent from the school's teacher list is
                // fetched individually and appended. Later sections then find it, so it is fetched
                // only once. For example, if sections reference A and B and the list holds only A,
                // B is fetched once and added.
                foreach (var section in sections)
                {
                    foreach (var teacher in section.Teachers)
                    {
                        if (teachers.All(t => t.Id != teacher))
                        {
                            var newTeacher = await client.GetTeacher(teacher);
                            teachers.Add(newTeacher);
                        }
                    }
                }

                buses.Add(new SchoolBus
                {
                    Sections = sections,
                    Students = students,
                    Teachers = teachers
                });
            }

            return buses;
        }
        
        /// <summary>
        /// One injector call per group. Which members count as removed is decided entirely by the
        /// wrangler's comparison.
        /// </summary>
        private void RemoveStaleGroupMembers(CleverDataWrangler dataWrangler)
        {
            var removedMembers = dataWrangler.RemovedGroupMembers();

            foreach (var member in removedMembers)
            {
                _injector.RemoveGroupMembers(member.GroupName, member.GroupMembers);
            }
        }

        private void InsertNewGroupMembers(CleverDataWrangler dataWrangler)
        {
            var newMembers = dataWrangler.AddedGroupMembers();
            foreach (var member in newMembers)
            {
                _injector.AddGroupMembers(member.GroupName, member.GroupMembers);
            }
        }

        /// <summary>
        /// The wrangler's summary is formatted into the status text, which becomes both the
        /// in-memory status and a new history line.
        /// </summary>
        private void UpdateImportStatus(CleverDataWrangler dataWrangler)
        {
            var status = CleverStatusFormatter.Format(dataWrangler.ReadStatus());
            UpdateLastImportStatus(status);
        }

        private void AddAccessRights(IEnumerable<clsAccessRight2> rights)
        {
            // Materialised so the injector and the logged count use the same list. The timing
            // covers only the injector call.
            var accessRightsList = rights.ToList();
            var startTime = DateTime.UtcNow;
            _injector.AddAccessRights(accessRightsList);
            Log.InfoFormat("Created: {0} access rights in {1}", accessRightsList.Count(),
                DateTime.UtcNow - startTime);
        }

        /// <summary>
        /// The timing here includes the wrangler building the groups as well as the injector call.
        /// The list is returned so RemoveStaleGroups can compare against it.
        /// </summary>
        private IEnumerable<clsGroup> AddGroups(CleverDataWrangler dataWrangler)
        {
            var startTime = DateTime.UtcNow;
            var groups = dataWrangler.Groups().ToList();
            _injector.AddGroups(groups);
            Log.InfoFormat("Created: {0} groups in {1}",
                groups.Count(), DateTime.UtcNow - startTime);
            return groups;
        }

        /// <summary>
        /// Stale means previously imported by this service but absent from this run. For example,
        /// snapshot GUIDs {g1,g2,g3} and imported {g2,g4} give stale {g1,g3}, and g4 is ignored.
        /// Groups not flagged by IsCleverGroup are never considered. The injector is skipped when
        /// nothing is stale.
        /// </summary>
        private void RemoveStaleGroups(IEnumerable<clsGroup> newlyImportedGroups, IEnumerable<clsGroup> currentGroups)
        {
            var startTime = DateTime.UtcNow;
            var newGroupGuids = newlyImportedGroups.Select(g => g.GroupNameAndType.GroupGUID).ToList();
            var currentCleverGroupGuids = PreviouslyImportedCleverGroupGuids(currentGroups).ToList();
            var staleGroupGuids = currentCleverGroupGuids.Except(newGroupGuids).ToList();
            if (staleGroupGuids.Any())
            {
                _injector.RemoveGroups(staleGroupGuids);
            }
            Log.InfoFormat("Removed: {0} stale groups in {1}",
                staleGroupGuids.Count,
                DateTime.UtcNow - startTime);
        }

        private static IEnumerable<string> PreviouslyImportedCleverGroupGuids(IEnumerable<clsGroup> currentGroups)
        {
            return currentGroups.Where(g => g.IsCleverGroup()).Select(g => g.GroupNameAndType.GroupGUID);
        }

        /// <summary>
        /// Returns the time in the round-trip "o" format, or an error string when the status holds
        /// DateTime.MinValue.
        /// </summary>
        public string GetLastImportTime(string args)
        {
            var time = ReadLastImportTime();
            if (!time.HasValue)
            {
                return "ERROR: Last import time not available";
            }

            return time.Value.ToString("o");
        }

        /// <summary>
        /// May return "Fetching..." while an import is running, since that status is only held in
        /// memory.
        /// </summary>
        public string GetLastImportStatus(string args)
        {
            return _lastImportStatus.Status;
        }

        private DateTime? ReadLastImportTime()
        {
            return _lastImportStatus.ImportTime == DateTime.MinValue
                ? (DateTime?)null
                : _lastImportStatus.ImportTime;
        }

        /// <summary>
        /// Only the last history line is parsed, since each status change appends one line. Any
        /// read or parse failure is logged and reported as the shared ERROR status.
        /// </summary>
        private CleverImportStatus ReadLastImportStatus()
        {
            if (!File.Exists(_importHistoryFile))
            {
                return UnknownImportStatus;
            }

            try
            {
                //Status is sent to the UI sever using Newtonsoft.Json serialization 
                //so using Newtonsoft.Json to deserialize ensures consistency in the name and case.
                return JsonConvert
                    .DeserializeObject<CleverImportStatus>(File.ReadAllLines(_importHistoryFile)
                        .LastOrDefault());
            }
            catch (Exception e)
            {
                Log.Error("Cannot read last import status: ", e);
                return ErrorImportStatus;
            }
        }

        /// <summary>
        /// Each call stamps the current UTC time and appends one JSON line, so the file keeps the
        /// full history and its last line is what ReadLastImportStatus returns after a restart.
        /// </summary>
        private void UpdateLastImportStatus(string status)
        {
            _lastImportStatus = new CleverImportStatus
            {
                Status = status,
                ImportTime = DateTime.UtcNow
            };

            File.AppendAllLines(_importHistoryFile, new[] { JsonConvert.SerializeObject(_lastImportStatus) });
        }

        /// <summary>
        /// Keeps the previous ImportTime, so GetLastImportTime keeps reporting the last finished
        /// import while fetching.
        /// </summary>
        private void SetStatusToFetching()
        {
            _lastImportStatus = new CleverImportStatus
            {
                Status = "Fetching...",
                ImportTime = _lastImportStatus.ImportTime
            };
        }

        /// <summary>
        /// An empty list only triggers a warning and is still saved. The cache is updated after the
        /// write, from the configuration object that was written.
        /// </summary>
        public string SaveCleverSchoolIds(string messageData)
        {
            var schoolIds = ServerApp.Message.ParseParameters(messageData);
            if (schoolIds.Length == 0)
            {
                Log.Warn("No school ids present");
            }

            Log.InfoFormat("Storing Clever school Ids: {0}", string.Join(", ", schoolIds));

            var configFile = ConfigurationPersister.RetrieveConfiguration();
            configFile.SchoolIds = schoolIds;
            ConfigurationPersister.WriteConfiguration(configFile);
            _schoolIds = configFile.SchoolIds;
            return "OK";
        }

        /// <summary>
        /// The IDs are wrapped in a Response, and its ResponseToSend string is the reply.
        /// </summary>
        [SuppressMessage("ReSharper", "InconsistentNaming")]
        public string RetrieveCleverSchoolIds(string messageData)
        {
            var configFile = ConfigurationPersister.RetrieveConfiguration();
            Log.InfoFormat("Retrieved Clever school Ids: {0}", string.Join(",", configFile.SchoolIds));
            var response = new Response(configFile.SchoolIds.ToArray());
            return response.ResponseToSend;
        }

        /// <summary>
        /// The JSON settings are split into two stored parts: the fine-grained settings become the
        /// default extended group rights, and the rest becomes the default console rights. No
        /// cached field changes, because the rights providers read the persister at each import.
        /// </summary>
        public string SaveConsoleAccessRights(string messageData)
        {
            Log.InfoFormat("Storing Clever teacher access rights template: {0}", messageData);
            var configFile = ConfigurationPersister.RetrieveConfiguration();
            var sisAccessRights = JsonConvert.DeserializeObject<SisAccessRightsSettings>(messageData);
            configFile.DefaultExtendedGroupAccessRights =
                sisAccessRights.FineGrainedSettings.ToExtendedGroupAccessRights();

            configFile.DefaultAccessRights =
                sisAccessRights.ToAccessRights();
            ConfigurationPersister.WriteConfiguration(configFile);

            return "OK";
        }

        /// <summary>
        /// Missing stored rights are replaced by default-constructed objects before the two parts
        /// are merged into one serialised result.
        /// </summary>
        public string RetrieveConsoleAccessRights()
        {
            var configFile = ConfigurationPersister.RetrieveConfiguration();
            return JsonConvert.SerializeObject(
                (configFile.DefaultAccessRights ?? new clsAccessRight2())
                .AccessRights(configFile.DefaultExtendedGroupAccessRights
                              ?? new clsGroupsAccess.clsExtendedGroupAccessRights()));
        }

        /// <summary>
        /// The raw message text becomes the district ID unchanged, and the cache used by
        /// GetAppToken and RetrieveInfo is refreshed after the write.
        /// </summary>
        public string SaveCleverDistrictId(string messageData)
        {
            Log.InfoFormat("Storing Clever district Id: {0}", messageData);
            var configFile = ConfigurationPersister.RetrieveConfiguration();
            configFile.DistrictId = messageData;
            ConfigurationPersister.WriteConfiguration(configFile);
            _districtId = configFile.DistrictId;
            return "OK";
        }

        [SuppressMessage("ReSharper", "InconsistentNaming")]
        public string RetrieveCleverDistrictId(string messageData)
        {
            var configFile = ConfigurationPersister.RetrieveConfiguration();
            Log.InfoFormat("Retrieved Clever district Id: {0}", configFile.DistrictId);
            return configFile.DistrictId;
        }

        /// <summary>
        /// Passing an empty imported list makes every group flagged by IsCleverGroup count as
        /// stale, so all of them are removed. Other groups are left alone.
        /// </summary>
        public string RemoveAllGroups()
        {
            RemoveStaleGroups(new List<clsGroup>(), _currentGroups());
            return "OK";
        }

        /// <summary>
        /// The reply holds two strings: the enabled flag as bool text ("True" or "False") and the
        /// time of day in 24-hour "HH:mm" form.
        /// </summary>
        [SuppressMessage("ReSharper", "InconsistentNaming")]
        public string RetrieveImportSchedule(string messageData)
        {
            var configFile = ConfigurationPersister.RetrieveConfiguration();
            Log.InfoFormat("Retrieved Clever scheduled import settings");
            var response = new Response(new[] { configFile.ScheduledImportEnabled.ToString(),
                configFile.ScheduledImportTime.ToString("HH:mm") });
            return response.ResponseToSend;
        }

        /// <summary>
        /// Any existing timer is torn down first, so at most one timer is armed. Called at
        /// construction, from SaveAllConfiguration and after each scheduled import.
        /// </summary>
        private void SetupScheduledImport()
        {
            StopScheduledImportTimer();

            if (_scheduledImportEnabled)
            {
                StartScheduledImportTimer();
            }
        }

        private void StartScheduledImportTimer()
        {
            // Only the time of day counts, compared with local time. For example, a 02:00 schedule
            // at 23:30 gives -21:30, and adding 24 hours gives a wait of 2:30.
            var waitTime = _scheduledImportTime.TimeOfDay - DateTime.Now.TimeOfDay;
            if (waitTime.TotalMinutes < 0)
            {
                waitTime += TimeSpan.FromHours(24);
            }

            _scheduledImportTimer = new Timer(waitTime.TotalMilliseconds);
            _scheduledImportTimer.Elapsed += OnScheduledImportTimer;
            _scheduledImportTimer.Start();
        }

        /// <summary>
        /// Elapsed is raised on a thread-pool thread, which blocks on Result until the import
        /// finishes and then re-arms the timer for the next day. A tick that arrives during an
        /// import returns before starting another.
        /// </summary>
        void OnScheduledImportTimer(object sender, ElapsedEventArgs eventArgs)
        {
            lock (_importInProgressLock)
            {
                // Since we defined the import task to run once a day, we must check here that an import is not already underway
                // If the timer elapsed while the SIS import is running, we want to discard the signal instead of starting a new one.
                if (_importInProgress)
                {
                    return;
                }
            }

            var returnMessage = CleverImport(_schoolIds).Result;

            SetupScheduledImport();
        }

        /// <summary>
        /// Stops the timer, detaches the handler, disposes it and clears the field. Any exception
        /// in detaching or disposing is only logged.
        /// </summary>
        private void StopScheduledImportTimer()
        {
            if (_scheduledImportTimer != null)
            {
                _scheduledImportTimer.Stop();
                try
                {
                    _scheduledImportTimer.Elapsed -= OnScheduledImportTimer;
                    _scheduledImportTimer.Dispose();
                    _scheduledImportTimer = null;
                }
                catch (Exception e)
                {
                    Log.InfoFormat(e.ToString());
                }
            }
        }

        public async Task<string> RetrieveInfo()
        {
            return await GetInfo(_districtId);
        }

        /// <summary>
        /// Every path returns the same JSON shape with ErrorMessage, District and Schools. A token
        /// failure or empty token gives an error reply. A GetDistricts timeout leaves the district
        /// null, so it is reported as no matching district. A GetSchools timeout still returns the
        /// district with an empty school list. Any other exception gives a generic error.
        /// </summary>
        public async Task<string> GetInfo(string districtId)
        {
            string appToken;
            try
            {
                appToken = _districtAppTokenProvider.GetDistrictAppToken(districtId);
            }
            catch (Exception e)
            {
                Log.Error($"{nameof(GetInfo)}: {nameof(_districtAppTokenProvider.GetDistrictAppToken)}: ", e);
                return GetRetrieveInfoJsonResponseError(e.Message);
            }

            if (string.IsNullOrEmpty(appToken))
            {
                Log.Error($"{nameof(GetInfo)}: Unable to retrieve district app token");
                return GetRetrieveInfoJsonResponseError("Unable to retrieve district app token");
            }
            try
            {
                var startTime = DateTime.UtcNow;
                Log.InfoFormat("Retrieve info for district id: {0}", districtId);
                using (var client = _cleverClientProvider.BuildClient(appToken))
                {
                    Clever.District district = null;
                    try
                    {
                        district = (await client.GetDistricts()).FirstOrDefault(d => d.Id == districtId);
                    }
                    catch (TaskCanceledException e)
                    {
                        Log.Error($"{nameof(GetInfo)}: {nameof(client.GetDistricts)} failed: (Cancelled:{e.CancellationToken.IsCancellationRequested}):\n{e}");
                    }
                    if (district == null)
                    {
                        Log.Error($"Retrieve Clever info failed: No matching district found for {districtId}");
                        return GetRetrieveInfoJsonResponseError("No matching district found");
                    }

                    IEnumerable<Clever.School> schools = new List<Clever.School>();
                    try
                    {
                        schools = await client.GetSchools();
                    }
                    catch (TaskCanceledException e)
                    {
                        Log.Error($"{nameof(GetInfo)}: {nameof(client.GetSchools)} failed: (Cancelled:{e.CancellationToken.IsCancellationRequested}):\n{e}");
                    }

                    var response = GetRetrieveInfoJsonResponse(district, schools);
                    Log.InfoFormat("Retrieve info for district id (took: {0}): {1}", DateTime.UtcNow - startTime,
                        districtId);
                    return response;
                }
            }
            catch (Exception ex)
            {
                Log.Error("Retrieve Clever info: ", ex);
                return GetRetrieveInfoJsonResponseError("Error retrieving Clever info");
            }
        }

        /// <summary>
        /// The empty district and empty school list give the error reply the same fields as a
        /// successful one.
        /// </summary>
        private static string GetRetrieveInfoJsonResponseError(string errorMessage)
        {
            var jsonObject = JObject.FromObject(new ServerApp.Clever.RetrieveInfo
            {
                ErrorMessage = errorMessage,
                District = new Clever.District { Id = "", Name = "" },
                Schools = new List<Clever.School>()
            });
            return jsonObject.ToString(Formatting.None);
        }

        private static string GetRetrieveInfoJsonResponse(Clever.District district, IEnumerable<Clever.School> schools)
        {
            var jsonObject = JObject.FromObject(new ServerApp.Clever.RetrieveInfo
            {
                ErrorMessage = "",
                District = district,
                Schools = schools
            });
            return jsonObject.ToString(Formatting.None);
        }

        public string RetrieveUsernameMappingPreference()
        {
            // Returns the enum member's name as text.
            return ConfigurationPersister.RetrieveConfiguration().UsernameMappingPreference.ToString();
        }

        /// <summary>
        /// Merges the converted stored configuration with the import source from the persister and
        /// the CSV paths from the import service. The argument is ignored.
        /// </summary>
        public string RetrieveAllConfiguration(string unused)
        {
            var sisConfiguration = CleverConfigurationConverter.ConvertCleverConfigurationToSisConfiguration(
                ConfigurationPersister.RetrieveConfiguration());
            sisConfiguration.ImportSource = new SisImportSourceOption()
            {
                Option = ConfigurationPersister.ReadImportSource()
            };
            sisConfiguration.StudentsCsvPath = _importService.ReadStudentsCsvPath();
            sisConfiguration.TeachersCsvPath = _importService.ReadTeachersCsvPath();

            return JsonConvert.SerializeObject(sisConfiguration);
        }

        /// <summary>
        /// The cached fields are updated and the timer is re-armed before the write, so the new
        /// schedule takes effect even if the write then throws. A new CleverConfiguration is built
        /// from the message rather than editing the stored one. The import source and CSV paths are
        /// not part of it.
        /// </summary>
        public string SaveAllConfiguration(string messageData)
        {
            var sisConfiguration = JsonConvert.DeserializeObject<SisConfiguration>(messageData);
            _scheduledImportEnabled = sisConfiguration.IsImportScheduleEnabled;
            _scheduledImportTime = sisConfiguration.ScheduledImportTime;
            _districtId = sisConfiguration.DistrictId;
            _schoolIds = sisConfiguration.SchoolIds;
            SetupScheduledImport();
            var cleverConfiguration = new CleverConfiguration
            {
                DefaultExtendedGroupAccessRights
                    = sisConfiguration.AccessRights.FineGrainedSettings
                        .ToExtendedGroupAccessRights(),
                DefaultAccessRights = sisConfiguration.AccessRights.ToAccessRights(),
                SchoolIds = sisConfiguration.SchoolIds,
                DistrictId = sisConfiguration.DistrictId,
                ScheduledImportTime = sisConfiguration.ScheduledImportTime,
                ScheduledImportEnabled = sisConfiguration.IsImportScheduleEnabled,
                UsernameMappingPreference = sisConfiguration.UsernameMappingPreference,
                AdminUsers = sisConfiguration.AdminUsers
            };
            ConfigurationPersister.WriteConfiguration(cleverConfiguration);
            return "OK";
        }

        public string SaveUsernameMappingPreference(string messageData)
        {
            Log.InfoFormat("Storing Clever username mapping preference: {0}", messageData);
            var configFile = ConfigurationPersister.RetrieveConfiguration();
            // The TryParse result is ignored, so text that is not a member name leaves the
            // preference at the enum's default value, and that value is saved.
            Enum.TryParse(messageData, out CleverUsernamePreference preference);
            configFile.UsernameMappingPreference = preference;
            ConfigurationPersister.WriteConfiguration(configFile);

            return "OK";
        }

        public string SaveAdminUsers(string messageData)
        {
            Log.InfoFormat("Storing Clever admin users: {0}", messageData);
            var config = ConfigurationPersister.RetrieveConfiguration();
            // Expects a JSON array of strings and replaces the stored list as a whole.
            config.AdminUsers = JsonConvert.DeserializeObject<List<string>>(messageData);
            ConfigurationPersister.WriteConfiguration(config);
            return "OK";
        }

        public string RetrieveAdminUsers()
        {
            // A missing list is sent as an empty JSON array rather than null.
            return JsonConvert.SerializeObject(ConfigurationPersister.RetrieveConfiguration().AdminUsers
                                               ?? new List<string>());
        }
    }

    /// <summary>
    /// Plain pair of an ID and a user name, with no behaviour.
    /// </summary>
    public class DuplicateUser
    {
        public string Id { get; set; }
        public string UserName { get; set; }
    }

    public class GroupComparer : IEqualityComparer<clsGroupsAccess>
    {
        /// <summary>Determines whether the specified objects are equal.</summary>
        /// <param name="x">The first object to compare.</param>
        /// <param name="y">The second object to compare.</param>
        /// <returns>true if the specified objects are equal; otherwise, false.</returns>
        public bool Equals(clsGroupsAccess x, clsGroupsAccess y)
        {
            // ReferenceEquals covers the same instance and both-null before any member is read.
            // Otherwise two accesses are equal when name, access type and extended rights all
            // match.
            return ReferenceEquals(x, y)
                   || (x.GroupName == y.GroupName
                       && x.AccessType == y.AccessType
                       && x.ExtendedAccessRights.Equals(y.ExtendedAccessRights));
        }

        /// <summary>Returns a hash code for the specified object.</summary>
        /// <returns>A hash code for the specified object.</returns>
        /// <param name="obj">The <see cref="T:System.Object"></see> for which a hash code is to be returned.</param>
        /// <exception cref="T:System.ArgumentNullException">The type of <paramref name="obj">obj</paramref> is a reference type and <paramref name="obj">obj</paramref> is null.</exception>
        public int GetHashCode(clsGroupsAccess obj)
        {
            return obj.GetHashCode();
        }
    }

    /// <summary>
    /// Pairs a group name with its members, the same name-and-members pair the injector's add and
    /// remove member calls take.
    /// </summary>
    public class GroupMembersWithGroupName
    {
        public string GroupName;
        public IEnumerable<clsGroup.clsGroupMember> GroupMembers;
    }
}
