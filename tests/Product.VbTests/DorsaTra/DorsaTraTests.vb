Imports System.IO
Imports System.Reflection
Imports DorsaTra
Imports DorsaTra.DataAccess
Imports DorsaTra.DataAccess.DTO.QueryResults
Imports DorsaTra.DataAccess.EventLogging
Imports Definitions
Imports Xunit

Namespace DorsaTra

    ''' <summary>
    ''' The warehouse is process-wide (WarehouseLogs is a module), so all DorsaTra tests share one started folder.
    ''' </summary>
    Public Class DalFixture
        Implements IDisposable

        Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Public ReadOnly Proxy As New AccessProxy()
        Public VideosRefreshed As Integer

        Public Sub New()
            Directory.CreateDirectory(Folder)
            Proxy.LogRetentionProvider = Function() 30
            Proxy.LogPathProvider = Function() Folder
            Proxy.RefreshVideoRecordingsIndexProvider = Sub() VideosRefreshed += 1
            Proxy.DALStartup(Folder)
        End Sub

        ''' <summary>Sends the logs the repository holds (its 30-second timer does this) and waits until the query sees them.</summary>
        Public Sub Flush(query As Func(Of Task(Of IEnumerable(Of Object))), expected As Integer)
            Dim repo = GetType(iLogHighLevelAPI).GetField("repo", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Proxy.iLogDataAccess)
            repo.GetType().GetMethod("ProcessOperations", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(repo, {Nothing, Nothing})
            Dim until = DateTime.Now.AddSeconds(10)
            While query().Result.Count() < expected AndAlso DateTime.Now < until
                Threading.Thread.Sleep(50)
            End While
        End Sub

        Public Shared Sub WaitFor(condition As Func(Of Boolean))
            Dim until = DateTime.Now.AddSeconds(10)
            While Not condition() AndAlso DateTime.Now < until
                Threading.Thread.Sleep(50)
            End While
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            WarehouseLogs.WHLLayer.Shutdown()
            Directory.Delete(Folder, True)
        End Sub
    End Class

    <CollectionDefinition("DorsaTra")>
    Public Class DorsaTraCollection
        Implements ICollectionFixture(Of DalFixture)
    End Class

    <Collection("DorsaTra")>
    Public Class DorsaTraTests
        Private ReadOnly m_Fixture As DalFixture

        Public Sub New(fixture As DalFixture)
            m_Fixture = fixture
        End Sub

        <Fact>
        Public Sub DALStartup_PreparesAFreshFolder()
            For Each name In {"favData.iLogData", "groupData.iLogData", "sharpData.iLogData", Path.Combine("text", "Default.sqlite"), "DataAccessLog.log"}
                Assert.True(File.Exists(Path.Combine(m_Fixture.Folder, name)), name)
            Next
            Assert.NotNull(m_Fixture.Proxy.iLogQueryAccess)
            Assert.NotNull(m_Fixture.Proxy.BackupManager)
            Assert.Equal(30, m_Fixture.Proxy.ArchiveManager.DaysInterval)
            ' Favourites, Confide issues and the iLog2 groups each queue an upgrade of the old stores.
            Assert.Equal(3, m_Fixture.Proxy.EventLog.FetchEvents(Of UpgradeStartedEvent)().Count())
        End Sub

        ''' <summary>Reads client log text (fields split by character 1) as the server does and stores each log under a new common id.</summary>
        Private Sub AddLogs(user As String, day As String, ParamArray rawLogs As String())
            For Each log In m_Fixture.Proxy.iLogDataAccess.CreateLogDTOObject(String.Join(ChrW(2), rawLogs), "", "")
                log.Username = user
                log.TodaysDate = day
                log.CommonLogId = m_Fixture.Proxy.iLogDataAccess.CreateCommonLogRowId()
                m_Fixture.Proxy.iLogDataAccess.AddNewLog(log)
                m_Fixture.Proxy.iLogDataAccess.CreateGroupToCommonIdLinkRecords(log.CommonLogId, {New ClientLogGroup("lab", "Lab", ApplicationDataDLL.LogGroupType.UserGroup, 7)}.ToList())
            Next
        End Sub

        Private Shared Function Raw(ParamArray fields As String()) As String
            Return String.Join(ChrW(1), fields)
        End Function

        <Fact>
        Public Sub InsertedLogs_AreFoundByTheLogViewerQueries()
            AddLogs("ann", "2026-03-04",
                    Raw("LogType=0", "ComputerName=pc1", "DateTimeStamp=10:15:00", "PathNameOfExe=C:\apps\calc.exe"),
                    Raw("LogType=2", "ComputerName=pc1", "DateTimeStamp=10:16:00", "WebsiteURL=http://example.org/"),
                    Raw("LogType=-1", "ComputerName=pc1"))
            AddLogs("bob", "2026-03-05", Raw("LogType=0", "ComputerName=pc2", "DateTimeStamp=09:00:00", "PathNameOfExe=C:\apps\notepad.exe"))
            Dim q = m_Fixture.Proxy.iLogQueryAccess
            Dim appQuery = Function() q.GetFullApplicationLogAsync(New DTO.LogViewerQuery With {.DateStart = #2026-03-04#, .DateEnd = #2026-03-04#, .User = "ann"}, 10)
            m_Fixture.Flush(appQuery, 1)

            Assert.Equal({"ann"}, q.GetUsersForDate("2026-03-04", Nothing).Result.Cast(Of DistinctUsername).Select(Function(u) u.Username))
            Dim apps = appQuery().Result.Cast(Of ApplicationResult).ToList()
            Assert.Equal("C:\apps\calc.exe", Assert.Single(apps).Path)
            Assert.Equal("10:15:00", apps(0).Time)
        End Sub
        <Fact>
        Public Sub InsertedActivity_IsListedByDateComputerPrinterAndUserDay()
            ' The group queries match the day the group link was stored, which is the day a log arrives.
            Dim day = DateTime.Now.ToString("yyyy-MM-dd")
            AddLogs("kay", day,
                    Raw("LogType=1", "ComputerName=pc10", "DateTimeStamp=14:00:00", "OpenedClosed=OPEN", "WindowCaption=Homework - Word"),
                    Raw("LogType=2", "ComputerName=pc10", "DateTimeStamp=14:01:00", "WebsiteURL=http://news.example/"),
                    Raw("LogType=4", "ComputerName=pc10", "DateTimeStamp=14:02:00", "DocumentTitle=map.pdf", "PrinterName=Library", "PrintoutCopies=1", "PrintoutPages=1"),
                    Raw("LogType=5", "ComputerName=pc10", "DateTimeStamp=14:03:00", "DeletedFileName=C:\temp\old.txt"))
            m_Fixture.Proxy.iLogDataAccess.AddNewSecurityLog(New DTO.SecurityLog(String.Join(ChrW(1), {"1", "kay", "pc10", "logon"})))
            Dim q = m_Fixture.Proxy.iLogQueryAccess
            Dim logonOf = Function() q.GetDistinctUserLogUsersAsync().Result.Cast(Of SecurityLogResult).SingleOrDefault(Function(r) r.Username = "kay")
            ' The group links are stored apart from the logs: wait until the group's day lists them, and for the logon.
            Dim groupDay = Function() q.GetAllDataForGroupAndDate(7, day, 100).ContinueWith(Function(t) t.Result.Where(Function(r) CType(r, UserDataAllLogResult).Username = "kay"))
            m_Fixture.Flush(groupDay, 4)
            DalFixture.WaitFor(Function() logonOf() IsNot Nothing)

            Dim userDay = Function() q.GetAllDataForUserAndDate(day, "pc10", "kay", Nothing)

            Assert.Equal({"Delete C:\temp\old.txt", "Print map.pdf", "Website http://news.example/", "Window Homework - Word"},
                         userDay().Result.Cast(Of UserDataAllLogResult).Select(Function(r) r.Type & " " & r.Details).OrderBy(Function(t) t))
            Assert.Equal({day}, q.GetAllDatesForUser({"kay"}, {7}.ToList()).Result.Cast(Of DistinctDateResult).Select(Function(d) d.DateOfLog))
            Assert.Equal({day}, q.GetAllDates({"pc10"}, Nothing).Result.Cast(Of DistinctDateResult).Select(Function(d) d.DateOfLog))
            Assert.Contains(Date.Parse(day), q.GetAllDatesForSpecific({7}, LogTree.ItemType.Group).Result.Cast(Of DistinctGroupDate).Select(Function(d) d.DateOfRecord))
            Assert.Equal("pc10", CType(Assert.Single(q.GetComputersForUser("kay", day, {7}.ToList()).Result), DistinctComputer).Computer)
            Assert.Contains("Library", iLogQueryHighLevelAPI.DistinctPrinters().Result)
            Assert.Equal("Homework - Word", CType(Assert.Single(q.GetDistinctWindowLogsAsync(day, "kay", 7).Result), UserWindowLogResult).WindowCaption)
            Dim deleted = CType(Assert.Single(q.GetUserDeletedLogs(day, "pc10", "kay", {7}.ToList()).Result), UserDeletedLogsResult)
            Assert.Equal({"14:03:00", "C:\temp\old.txt"}, {deleted.TimeOfLog, deleted.Path})
            Assert.Equal(4, groupDay().Result.Count())
            Dim site = CType(Assert.Single(q.GetWebsiteLogs(New DTO.LogViewerQuery With {.DateStart = Date.Parse(day), .DateEnd = Date.Parse(day), .User = "kay"}, 10).Result), WebsiteResult)
            Assert.Equal("http://news.example/", site.URL)
            Dim logon = logonOf()
            Assert.Equal({day, "pc10", "1", "logon"}, {logon.DateOfLog, logon.ComputerName, CStr(logon.Action), logon.ExtraInfo})
        End Sub
        <Fact>
        Public Sub Reports_CountTopApplicationsAndSerialise()
            Dim launch = Raw("LogType=0", "ComputerName=pc3", "DateTimeStamp=08:00:00", "PathNameOfExe=word.exe")
            AddLogs("dan", "2026-04-01", launch, launch, Raw("LogType=0", "ComputerName=pc3", "DateTimeStamp=08:30:00", "PathNameOfExe=paint.exe"))
            Dim r = m_Fixture.Proxy.iLogReportAccess
            ' Parameters: database, user, computer, start date, start time, end date, end time, custom value.
            Dim request = Function() New DTO.ReportRequest(LogViewerReportType.TopApplications, String.Join(ChrW(1), {"", "dan", "", "2026-04-01", "", "", "", ""}), 0, "")
            m_Fixture.Flush(Function() r.PerformReport(request()), 2)

            Assert.Equal("Opened" & ChrW(1) & "Path" & ChrW(2) & "2" & ChrW(1) & "word.exe" & ChrW(2) & "1" & ChrW(1) & "paint.exe", r.PerformReportToString(request()).Result)
            Assert.Empty(r.PerformReport(New DTO.ReportRequest(LogViewerReportType.TopApplications, String.Join(ChrW(1), {"", "dan", "", "2026-04-02", "", "", "", ""}), 0, "")).Result)
            Assert.Equal(2, r.PerformReport(New DTO.ReportRequest(LogViewerReportType.TopApplications, String.Join(ChrW(1), {"", "dan", "", "2026-03-31", "", "2026-04-01", "23:00:00", ""}), 0, "")).Result.Count())
            Assert.Empty(r.PerformReport(New DTO.ReportRequest(LogViewerReportType.TopApplications, String.Join(ChrW(1), {"", "dan", "", "2026-03-31", "", "2026-04-01", "07:00:00", ""}), 0, "")).Result)
        End Sub

        <Fact>
        Public Sub ViolationCountBySeverity_CountsAndListsTheViolations()
            Dim violation = Function(time As String, reason As String, severity As Integer) Raw("LogType=3", "ComputerName=pc11", "DateTimeStamp=" & time, "ViolationReason=" & reason, "ViolationSeverityLevel=" & severity)
            AddLogs("ola", "2026-07-01", violation("09:00:00", "game", 2), violation("09:05:00", "game", 2), violation("09:10:00", "chat", 1))
            ' A violation of the next day is not among the day's details.
            AddLogs("ola", "2026-07-02", violation("09:00:00", "quiz", 1))
            ' pia's violation is linked to a user group and a computer group.
            Dim dal = m_Fixture.Proxy.iLogDataAccess
            Dim linked = dal.CreateLogDTOObject(violation("09:20:00", "chat", 1), "", "").Single()
            linked.Username = "pia"
            linked.TodaysDate = "2026-07-01"
            linked.CommonLogId = dal.CreateCommonLogRowId()
            dal.AddNewLog(linked)
            dal.CreateGroupToCommonIdLinkRecords(linked.CommonLogId, {New ClientLogGroup("lab", "Lab", ApplicationDataDLL.LogGroupType.UserGroup, 7), New ClientLogGroup("pcs", "Pcs", ApplicationDataDLL.LogGroupType.ComputerGroup, 8)}.ToList())
            Dim r = m_Fixture.Proxy.iLogReportAccess
            Dim request = Function(custom As String, extended As Boolean) New DTO.ReportRequest(LogViewerReportType.ViolationCountBySeverity, String.Join(ChrW(1), {"", "ola", "", "2026-07-01", "", "", "", custom}), 0, "", extended)
            m_Fixture.Flush(Function() r.PerformReport(request("", True)), 3)
            m_Fixture.Flush(Function() m_Fixture.Proxy.iLogQueryAccess.GetDistinctViolationsForDetailsAsync("2026-07-01", "pia", 8), 1)

            Assert.Equal({"2 Severe", "1 Moderate"}, r.PerformReport(request("", False)).Result.Cast(Of TopViolationsSeverity).Select(Function(v) v.Total & " " & v.Severity.ToString()))
            Assert.Equal({"09:00:00", "09:05:00"}, r.PerformReport(request("Severe", True)).Result.Cast(Of ExtendedViolation).Select(Function(v) v.TimeOfLog).OrderBy(Function(t) t))
            Assert.Equal({"chat", "game", "game"}, m_Fixture.Proxy.iLogQueryAccess.GetDistinctViolationsForDetailsAsync("2026-07-01", "ola", 7).Result.Cast(Of ViolationSummaryResult).Select(Function(v) v.Reason).OrderBy(Function(t) t))
            Assert.Equal(2, m_Fixture.Proxy.iLogQueryAccess.GetViolationSessionHistoryForUser("2026-07-01", "pc11", "ola", Nothing, 2).Result.Count())
            Assert.Equal({"1 pia"}, m_Fixture.Proxy.iLogQueryAccess.GetDistinctViolationUsersAsync(#2026-07-01#, {7, 8}.ToList()).Result.Cast(Of ViolationCounts).Where(Function(c) c.User = "pia").Select(Function(c) c.Count & " " & c.User))
        End Sub
        <Fact>
        Public Sub UpdateData_ChangesTheViolationFoundByItsRecordId()
            AddLogs("cat", "2026-04-02", Raw("LogType=3", "ComputerName=pc4", "DateTimeStamp=11:00:00", "ViolationReason=game", "ViolationSeverityLevel=2"))
            Dim q = m_Fixture.Proxy.iLogQueryAccess
            Dim query = Function() q.GetDistinctViolationsForDetailsAsync(New DTO.LogViewerQuery With {.DateStart = #2026-04-02#, .DateEnd = #2026-04-02#, .User = "cat"})
            m_Fixture.Flush(query, 1)
            Dim found = CType(Assert.Single(query().Result), ViolationSummaryResult)
            Assert.Equal("game", found.Reason)
            Assert.Equal(0, found.VioStatus)

            m_Fixture.Proxy.iLogUpdateAccess.UpdateData(New UpdateDataRequest With {.ID = {found.RecordID, "no-dot"}.ToList(), .Table = "ViolationLogs", .Parameters = New Dictionary(Of String, Object) From {{"ViolationStatus", 4}}})
            Dim until = DateTime.Now.AddSeconds(10)
            While CType(query().Result.Single(), ViolationSummaryResult).VioStatus <> 4 AndAlso DateTime.Now < until
                Threading.Thread.Sleep(50)
            End While
            Assert.Equal(4, CType(query().Result.Single(), ViolationSummaryResult).VioStatus)
        End Sub
        <Fact>
        Public Sub Groups_AndSharp_AreStoredThroughTheirRepositories()
            Dim groups = m_Fixture.Proxy.GroupsDataAccess
            groups.AddOrUpdateIfExists(New ClientLogGroup("g-1", "Year 7", ApplicationDataDLL.LogGroupType.UserGroup))
            groups.AddOrUpdateIfExists(New ClientLogGroup("g-1", "Year 8", ApplicationDataDLL.LogGroupType.UserGroup))
            Dim stored = Assert.Single(groups.GetGroupListForGuidAndName({"g-1"}.ToList(), New List(Of String)))
            Assert.Equal("Year 8", stored.GroupName)
            Assert.True(stored.RowId > 0)
            groups.Remove(stored)
            Assert.Empty(groups.GetGroupListForGuidAndName({"g-1"}.ToList(), {"Year 8"}.ToList()))

            Dim sharp = m_Fixture.Proxy.SharpDataAccess
            sharp.AddUser("teacher")
            Dim issue As New ApplicationDataDLL.clsTaltetraSettings.clsSharpIssue With {.issue = "bullying", .contact = "pupil", .severity = 1, .assignto = "teacher", .UTCDateReported = DateTime.UtcNow}
            sharp.ReportIssue(TaltetraCommon.clsXMLSerialise.Serialise(issue, Nothing))
            Dim reported = Assert.Single(sharp.GetIssuesByUsername(sharp.GetUser("teacher")))
            sharp.SetSeverity(reported.ID & ChrW(1) & "3")
            Assert.Equal(3, sharp.GetAllIssues().Single().Severity)
            Assert.Equal("MUST_REPLACE", sharp.CanDeleteUser("teacher"))
            sharp.DeleteExpiredIssues(DateTime.Now.AddDays(1))
            Assert.Empty(sharp.GetAllIssues())
            Assert.Equal("TRUE", sharp.CanDeleteUser("teacher"))
        End Sub
        <Fact>
        Public Sub Groups_RenamedBack_StoreTheFirstNameAgain()
            Dim groups = m_Fixture.Proxy.GroupsDataAccess
            For Each name In {"Year 7", "Year 8", "Year 7"}
                groups.AddOrUpdateIfExists(New ClientLogGroup("g-2", name, ApplicationDataDLL.LogGroupType.UserGroup))
            Next
            Assert.Equal("Year 7", Assert.Single(groups.GetGroupListForGuidAndName({"g-2"}.ToList(), New List(Of String))).GroupName)
        End Sub
        <Fact>
        Public Sub DoBackupNow_ArchivesTheStores_ThenExpiresOldImageFolders()
            Dim images = Path.Combine(m_Fixture.Folder, "Images")
            Directory.CreateDirectory(Path.Combine(images, DateTime.Now.AddDays(-40).ToString("yyyy-MM-dd")))
            Directory.CreateDirectory(Path.Combine(images, DateTime.Now.AddDays(-1).ToString("yyyy-MM-dd")))
            Dim refreshed = m_Fixture.VideosRefreshed
            m_Fixture.Proxy.BackupManager.DoBackupNow()
            DalFixture.WaitFor(Function() m_Fixture.VideosRefreshed > refreshed)

            Dim backup = Assert.Single(m_Fixture.Proxy.EventLog.FetchEvents(Of BackupOperationEvent)())
            Assert.True(backup.Succeeded)
            Dim zip = Path.Combine(m_Fixture.Folder, "Backup", backup.Filename)
            Using archive = IO.Compression.ZipFile.OpenRead(zip)
                Dim names = archive.Entries.Select(Function(e) e.Name).ToList()
                Assert.Equal(4, names.Count)
                Assert.Contains("favData.iLogData", names)
                Assert.Contains("groupData.iLogData", names)
                Assert.Contains("sharpData.iLogData", names)
            End Using
            Assert.Equal({DateTime.Now.AddDays(-1).ToString("yyyy-MM-dd")}, Directory.GetDirectories(images).Select(Function(d) Path.GetFileName(d)))
        End Sub

        <Fact>
        Public Sub PerformExpiry_DropsLogsPastRetention_ThenVacuums()
            AddLogs("pat", DateTime.Now.AddDays(-45).ToString("yyyy-MM-dd"), Raw("LogType=0", "ComputerName=pc12", "DateTimeStamp=10:00:00", "PathNameOfExe=old.exe"))
            AddLogs("pat", DateTime.Now.ToString("yyyy-MM-dd"), Raw("LogType=0", "ComputerName=pc12", "DateTimeStamp=00:00:01", "PathNameOfExe=new.exe"))
            Dim patLogs = Function() CType(m_Fixture.Proxy.iLogReportAccess.PerformReport(New DTO.ReportRequest(LogViewerReportType.TopApplications, String.Join(ChrW(1), {"", "pat", "", DateTime.Now.AddDays(-60).ToString("yyyy-MM-dd"), "", DateTime.Now.ToString("yyyy-MM-dd"), "23:59:59", ""}), 0, "")), Task(Of IEnumerable(Of Object)))
            m_Fixture.Flush(patLogs, 2)
            Dim backup = m_Fixture.Proxy.BackupManager
            Dim vacuumed As DataAccessLayer.Models.QueueObjects.DataOperations.Vacuum.VacuumResult = Nothing
            Dim original = backup.VacuumCompleteCallback
            backup.VacuumCompleteCallback = Sub(result)
                                                original(result)
                                                vacuumed = result
                                            End Sub
            Try
                backup.PerformExpiry()
                DalFixture.WaitFor(Function() vacuumed IsNot Nothing)
            Finally
                backup.VacuumCompleteCallback = original
            End Try

            Assert.NotEmpty(vacuumed.Results)
            Assert.Equal({"new.exe"}, patLogs().Result.Cast(Of TopApplications).Select(Function(a) a.Path))
        End Sub
        <Fact>
        Public Sub MigrateFavoritesData_CopiesTheLegacyFavourites()
            Dim folder = Path.Combine(m_Fixture.Folder, "legacy")
            Directory.CreateDirectory(Path.Combine(folder, "Text"))
            Using c As New System.Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(folder, "Text", "TaltetraLogs.ilog"))
                c.Open()
                Using cmd = c.CreateCommand()
                    cmd.CommandText = "CREATE TABLE LOOKUP_USERS (Id INTEGER, Username TEXT); CREATE TABLE LOOKUP_Favourites (Id INTEGER, Fav_Data TEXT);" &
                        "CREATE TABLE Favourite_Reference (FavType TEXT, FriendlyName TEXT, UserId INTEGER, Browser INTEGER, ExtraData TEXT, FavouriteID INTEGER);" &
                        "INSERT INTO LOOKUP_USERS VALUES (1, 'gil'); INSERT INTO LOOKUP_Favourites VALUES (5, 'http://maths.example/'), (6, 'calc.exe');" &
                        "INSERT INTO Favourite_Reference VALUES ('User_URL', 'Maths', 1, 0, '', 5), ('Global_App', 'Calculator', 1, 0, '-x', 6);"
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Dim migration As New Migration(folder)
            Dim completed As UpgradeCompleteEvent = Nothing
            AddHandler migration.UpgradeOperationCompleted, Sub(e) completed = e
            migration.MigrateFavoritesData()
            DalFixture.WaitFor(Function() completed IsNot Nothing)

            Assert.True(completed.Succeeded)
            Dim favourites As New FavoritesHighLevelAPI(folder)
            Assert.Equal("http://maths.example/", Assert.Single(favourites.GetAll("user", "gil")).m_FavouriteData)
            Dim globalApp = Assert.Single(favourites.GetAllGlobal())
            Assert.Equal({"Calculator", "-x"}, {globalApp.m_FavouriteFriendlyName, globalApp.m_FavouriteExData})
        End Sub
        <Fact>
        Public Sub Favourites_AddListAndRemove_SignalTheGlobalList()
            Dim favs = m_Fixture.Proxy.FavoritesDataAccess
            Dim signalled As List(Of ApplicationDataDLL.FavouritesData.Favourite_Data) = Nothing
            AddHandler favs.UpdateClients, Sub(g) signalled = g
            Dim raw = Function(type As ApplicationDataDLL.FavouritesData.Favourite_Type, browser As Browser_Type) TaltetraCommon.clsXMLSerialise.Serialise(New ApplicationDataDLL.FavouritesData.Favourite_Data With {
                .m_FavouriteType = type, .m_FavouriteFriendlyName = "Maps", .m_FavouriteData = "http://maps.example/", .m_FavouriteExData = "", .m_BrowserSelection = browser}, Nothing)

            favs.Add(raw(ApplicationDataDLL.FavouritesData.Favourite_Type.Process_Start, Browser_Type.InternetExplorer), "kim")
            Assert.Equal(Browser_Type.InternetExplorer, Assert.Single(signalled).m_BrowserSelection)
            favs.Add(raw(ApplicationDataDLL.FavouritesData.Favourite_Type.UFav2, Browser_Type.Firefox), "kim")
            Assert.Single(signalled)
            Assert.Equal("http://maps.example/", Assert.Single(favs.GetAll("user", "kim")).m_FavouriteData)
            Assert.Empty(favs.GetAll("user", "lee"))

            favs.Remove(raw(ApplicationDataDLL.FavouritesData.Favourite_Type.Process_Start, Browser_Type.InternetExplorer), "kim")
            Assert.Empty(signalled)
            Assert.Single(favs.GetAll("user"))
        End Sub
        <Fact>
        Public Sub ArchiveNow_SendsNewLogsToANewDatasource()
            Dim active = False
            WarehouseLogs.WHLLayer.SubscribeToDatasourceBecomeActiveEvent(Sub() active = True)
            m_Fixture.Proxy.ArchiveManager.ArchiveNow()
            DalFixture.WaitFor(Function() active)
            Dim archived = Assert.Single(m_Fixture.Proxy.EventLog.FetchEvents(Of ArchiveCompletedEvent)())
            Assert.Equal(m_Fixture.Folder, Path.GetDirectoryName(archived.FilePath))
            Assert.True(m_Fixture.Proxy.ArchiveManager.LastArchiveTime > DateTime.Now.AddMinutes(-1))

            AddLogs("hal", "2026-05-01", Raw("LogType=0", "ComputerName=pc5", "DateTimeStamp=12:00:00", "PathNameOfExe=maps.exe"))
            Dim q = m_Fixture.Proxy.iLogQueryAccess
            Dim query = Function() q.GetFullApplicationLogAsync(New DTO.LogViewerQuery With {.DateStart = #2026-05-01#, .DateEnd = #2026-05-01#, .User = "hal"}, 10)
            m_Fixture.Flush(query, 1)
            Assert.Equal("maps.exe", CType(Assert.Single(query().Result), ApplicationResult).Path)
            Using c As New System.Data.SQLite.SQLiteConnection("Data Source=" & archived.FilePath)
                c.Open()
                Using cmd = c.CreateCommand()
                    cmd.CommandText = "SELECT COUNT(*) FROM ApplicationLogs WHERE User = 'hal'"
                    Assert.Equal(1L, CLng(cmd.ExecuteScalar()))
                End Using
            End Using
            ' The archived Default store and the new one are both vacuumed.
            Dim vacuumed As DataAccessLayer.Models.QueueObjects.DataOperations.Vacuum.VacuumResult = Nothing
            WarehouseLogs.PerformVacuum(Sub(result) vacuumed = result)
            DalFixture.WaitFor(Function() vacuumed IsNot Nothing)
            Assert.All(vacuumed.Results, Sub(v) Assert.True(v.ResultStatus = DataAccessLayer.Models.QueueObjects.DataOperations.Vacuum.VacuumOpResult.Completed, v.DatabaseName & ": " & v.Failure?.ToString()))
            Assert.Single(vacuumed.Results, Function(v) v.DatabaseName = "Default")
        End Sub
        <Fact>
        Public Sub PrintSummary_FiltersTheDayByComputerList()
            AddLogs("ian", "2026-05-02",
                    Raw("LogType=4", "ComputerName=pc6", "DateTimeStamp=13:00:00", "DocumentTitle=essay.docx", "PrinterName=Lab", "PrintoutCopies=2", "PrintoutPages=3"),
                    Raw("LogType=4", "ComputerName=pc7", "DateTimeStamp=13:05:00", "DocumentTitle=notes.txt", "PrinterName=Lab", "PrintoutCopies=1", "PrintoutPages=1"))
            Dim q = m_Fixture.Proxy.iLogQueryAccess
            m_Fixture.Flush(Function() q.GetPrintSummary("2026-05-02", {7}.ToList()), 2)

            Assert.Equal(2, q.GetPrintSummary("2026-05-02", Nothing).Result.Count())
            Dim onPc6 = CType(Assert.Single(q.GetPrintSummary("2026-05-02" & ChrW(2) & "comp" & ChrW(2) & "pc6,pc8", {7}.ToList()).Result), PrintSummaryResult)
            Assert.Equal({"essay.docx", "13:00:00", "2", "3"}, {onPc6.DocumentTitle, onPc6.TimeOfLog, CStr(onPc6.Copies), CStr(onPc6.Pages)})
            Assert.Empty(q.GetPrintSummary("2026-05-02", {8}.ToList()).Result)
            Assert.Single(iLogQueryHighLevelAPI.DistinctPrinters().Result, Function(p) p = "Lab")
        End Sub
    End Class
End Namespace
