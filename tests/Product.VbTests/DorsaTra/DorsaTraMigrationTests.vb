Imports System.Data.SQLite
Imports System.IO
Imports DorsaTra.DataAccess
Imports DorsaTra.DataAccess.EventLogging
Imports Xunit

Namespace DorsaTra

    <Collection("DorsaTra")>
    Public Class DorsaTraMigrationTests
        Private ReadOnly m_Fixture As DalFixture

        Public Sub New(fixture As DalFixture)
            m_Fixture = fixture
        End Sub

        Private Shared Function Sql(file As String, text As String) As Object
            Using c As New SQLiteConnection("Data Source=" & file)
                c.Open()
                Using cmd = c.CreateCommand()
                    cmd.CommandText = text
                    Return cmd.ExecuteScalar()
                End Using
            End Using
        End Function

        Private Shared Function Run(folder As String, start As Action(Of Migration)) As UpgradeCompleteEvent
            Dim migration As New Migration(folder)
            Dim completed As UpgradeCompleteEvent = Nothing
            AddHandler migration.UpgradeOperationCompleted, Sub(e) completed = e
            start(migration)
            DalFixture.WaitFor(Function() completed IsNot Nothing)
            Return completed
        End Function

        <Fact>
        Public Sub MigrateLocalILog_AndMigrateSharpData_CopyTheLegacyStore()
            Dim folder = Path.Combine(m_Fixture.Folder, "legacy-ilog")
            Directory.CreateDirectory(Path.Combine(folder, "Text"))
            Dim ilog = Path.Combine(folder, "Text", "TaltetraLogs.ilog")
            Dim common = "ID INTEGER, DateOfLog TEXT, TimeOfLog TEXT, User INTEGER, Computer INTEGER"
            Sql(ilog, "CREATE TABLE LOOKUP_Users (ID INTEGER, Username TEXT); CREATE TABLE LOOKUP_Computers (ID INTEGER, ComputerName TEXT);" &
                "CREATE TABLE LOOKUP_Applications (ID INTEGER, Path TEXT); CREATE TABLE LOOKUP_DeletedFiles (ID INTEGER, Path TEXT);" &
                "CREATE TABLE LOOKUP_Websites (ID INTEGER, URL TEXT); CREATE TABLE LOOKUP_WindowCaption (ID INTEGER, WindowCaption TEXT);" &
                "CREATE TABLE LOOKUP_VioDescription (ID INTEGER, Definition TEXT);" &
                $"CREATE TABLE LOG_ApplicationLogs ({common}, Path INTEGER); CREATE TABLE LOG_DeleteLogs ({common}, Path INTEGER);" &
                $"CREATE TABLE LOG_PrintLogs ({common}, DocumentTitle TEXT, Printer TEXT, ColorMono TEXT, Copies INTEGER, Pages INTEGER, PaperSize INTEGER);" &
                $"CREATE TABLE LOG_WebsiteLogs ({common}, URL INTEGER); CREATE TABLE LOG_WindowLogs ({common}, WindowCaption INTEGER, Status TEXT);" &
                $"CREATE TABLE LOG_ViolationLogs ({common}, Reason TEXT, ScreenshotLocation TEXT, VideoLocation TEXT, Severity INTEGER, Notes TEXT, Trigger TEXT," &
                " PolicyName TEXT, ScreenshotMD5 TEXT, VioStatus INTEGER, VioType INTEGER, DefinitionLookup INTEGER);" &
                "INSERT INTO LOOKUP_Users VALUES (1, 'joy'); INSERT INTO LOOKUP_Computers VALUES (2, 'pc9'); INSERT INTO LOOKUP_Applications VALUES (3, 'calc.exe');" &
                "INSERT INTO LOG_ApplicationLogs VALUES (40, '2025-09-01', '08:15:00', 1, 2, 3), (41, '2025-09-01', '08:16:00', 1, 2, 3);" &
                "CREATE TABLE SHARP_users (UserID INTEGER, username TEXT); CREATE TABLE SHARP_issue_to_user (issue_id INTEGER, user_id INTEGER);" &
                "CREATE TABLE SHARP_Issues (IssueID INTEGER, IssueContent TEXT, contactDetails TEXT, catagory INTEGER, subcat INTEGER, createdDate TEXT, severity INTEGER, status INTEGER, beenRead INTEGER, notes TEXT);" &
                "INSERT INTO SHARP_users VALUES (5, 'head'); INSERT INTO SHARP_issue_to_user VALUES (6, 5);" &
                "INSERT INTO SHARP_Issues VALUES (6, 'lost bag', 'pupil', 1, 2, '2025-09-02 10:00:00', 2, 0, 0, '');")

            ' The target drive's free space is read through kernel32 (stubs/Kernel32Pipes under Mono) before the copy.
            Dim logs = Run(folder, Sub(m) m.MigrateLocalILog("owner-1"))
            Assert.True(logs.Succeeded, logs.Failure?.ToString())
            Dim ilog2 = Path.Combine(folder, "Text", "TaltetraLogsMigrated.ilog2")
            Assert.Equal("41 pc9 joy calc.exe 2025-09-01 08:16:00", CStr(Sql(ilog2, "SELECT ID || ' ' || Hostname || ' ' || User || ' ' || Path || ' ' || DateOfRecord FROM ApplicationLogs ORDER BY ID DESC")))
            Assert.Equal("owner-1", CStr(Sql(ilog2, "SELECT Value FROM WHL_Meta")))
            ' A second run finds the target and leaves it as it is.
            Assert.True(Run(folder, Sub(m) m.MigrateLocalILog("owner-2")).Succeeded)
            Assert.Equal("owner-1", CStr(Sql(ilog2, "SELECT Value FROM WHL_Meta")))

            Dim sharp = Run(folder, Sub(m) m.MigrateSharpData())
            Assert.True(sharp.Succeeded, sharp.Failure?.ToString())
            Dim issue = Assert.Single(New SharpHighLevelAPI(folder).GetAllIssues())
            Assert.Equal({"lost bag", "2025-09-02"}, {issue.Issue, issue.CreatedDate.ToString("yyyy-MM-dd")})
        End Sub
        <Fact>
        Public Sub MigrateiLog2Data_LinksUntaggedLogsToTheEntireNetworkGroup()
            ' A folder without a group store, whose catalogue lists the running warehouse's datasources.
            Dim folder = Path.Combine(m_Fixture.Folder, "legacy-ilog2")
            Directory.CreateDirectory(Path.Combine(folder, "text"))
            File.Copy(Path.Combine(m_Fixture.Folder, "text", "cata.logs"), Path.Combine(folder, "text", "cata.logs"))
            Dim store = Path.Combine(m_Fixture.Folder, "text", "Default.sqlite")
            Sql(store, "INSERT INTO ApplicationLogs (DateOfRecord, Hostname, User, Path) VALUES ('2025-10-01 09:00:00', 'pc0', 'untagged', 'old.exe')")
            Assert.True(Run(folder, Sub(m) m.MigrateiLog2Data()).Succeeded)
            Dim entireNetwork = Sql(Path.Combine(folder, "groupData.iLogData"), "SELECT ID FROM Groups WHERE GroupGuid = 'ENTIRENETWORK'")
            Assert.Equal(CLng(entireNetwork), CLng(Sql(store, "SELECT g.GroupId FROM ApplicationLogs a JOIN GroupToCommonId g ON g.CommonId = a.CommonID WHERE a.User = 'untagged'")))
            ' Every later start runs it again over the group store it made: logs untagged since are linked too.
            Sql(store, "INSERT INTO ApplicationLogs (DateOfRecord, Hostname, User, Path) VALUES ('2025-10-02 09:00:00', 'pc0', 'later', 'old.exe')")
            Run(folder, Sub(m) m.MigrateiLog2Data())
            Assert.Equal(CLng(entireNetwork), CLng(Sql(store, "SELECT g.GroupId FROM ApplicationLogs a JOIN GroupToCommonId g ON g.CommonId = a.CommonID WHERE a.User = 'later'")))
        End Sub
    End Class
End Namespace
