' Four upgrade paths move data from an older SQLite file into a new SQLite database whose tables
' come from the target schema, and each class fills in the same set of UpgradePath overrides.
' FavoriteDataV1 and SharpDataV1 read source rows into typed items and insert them one at a time
' inside a transaction on the target connection. iLog2V1 attaches the target file to the source
' connection and runs INSERT ... SELECT statements that swap lookup ids for their text. iLog2V2
' never reads SourcePath: it makes sure a default group exists in the target, then stamps a
' CommonID on unstamped log rows in every datasource listed in a catalog. The validation steps
' compare row counts per source/target table pair and throw on the first mismatch.
Imports System.IO
Imports DorsaTra.DataAccess.Models
Imports DorsaTra.DataAccess.Schema
Imports DorsaTra.DataAccess.Schema.Sharp
Imports DataAccessLayer.Connection
Imports DataAccessLayer.Connection.Abstraction
Imports ApplicationDataDLL.FavouritesData

Namespace DataAccess.UpgradePaths

    ''' <summary>
    ''' Moves favourites from the reference and lookup tables of the old file into the single
    ''' Favourites table of the new one.
    ''' </summary>
    Class FavoriteDataV1
        Inherits DataAccessLayer.Upgrading.UpgradePath

        ''' <summary>
        ''' Each instance builds its own factories, and both are always asked for the "SQLite"
        ''' provider.
        ''' </summary>
        Dim factory As New ConnectionFactory
        Dim translators As New TranslatorFactory
        Const provider = "SQLite"

        Sub New(source As String, target As String, targetSchema As DataAccessLayer.Models.Schema.Schema)
            MyBase.New(source, target, targetSchema)
        End Sub

        ''' <summary>
        ''' An existing target yields False rather than an exception. Only when the target is absent
        ''' does a missing source throw SourceFileInvalidException, so with both files present the
        ''' result is False.
        ''' </summary>
        Public Overrides Function VerifiyTargets() As Boolean
            If TargetAlreadyExists() Then
                Return False
            End If

            If Not SourceAlreadyExists() Then
                Throw New DataAccessLayer.Exceptions.Upgrading.SourceFileInvalidException(SourcePath)
            End If

            Return True
        End Function

        Public Overrides Function CreateTarget() As Boolean
            ' The translator is bound to the target connection and creates every table in
            ' TargetSchema there.
            Using conn = factory.GetConnection(provider, GetConnString(TargetPath))
                Dim translator = translators.GetTranslator(provider)
                translator.SetConnection(conn)
                translator.CreateSchema(TargetSchema)
            End Using

            Return True
        End Function

        Public Overrides Function PreFixTarget() As Boolean
            Return True
        End Function

        Public Overrides Function CopyData() As Boolean
            Using PreviousConnection = factory.GetConnection(provider, GetConnString(SourcePath))
                Using NewConnection = factory.GetConnection(provider, GetConnString(TargetPath))
                    Dim translator = translators.GetTranslator(provider)
                    translator.SetConnection(PreviousConnection)

                    ' The transaction covers the target connection only. Leaving the Using block
                    ' without Commit disposes it, which rolls back every insert made so far.
                    Using trans = StartTrans(NewConnection)

                        Dim sqlInsert = "INSERT INTO Favourites (FriendlyName, FavType, User, Browser, ExtraData, Favorite) VALUES (@FriendlyName, @FavType, @User, @Browser, @ExtraData, @Favorite)"
                        ' FavType text becomes a number: 'Global_URL' gives 1, 'User_App' 2,
                        ' 'User_URL' 3 and anything else 0, so a 'User_URL' row is written with
                        ' FavType 3. The inner joins drop any reference row whose UserId or
                        ' FavouriteID has no lookup row.
                        Dim sqlFetch = "SELECT CASE WHEN FR.FavType = 'User_App' THEN 2 WHEN FR.FavType = 'User_URL' THEN 3 WHEN FR.FavType = 'Global_URL' THEN 1 ELSE 0 END as 'FavType', FR.FriendlyName, US.Username as 'User', FR.Browser, FR.ExtraData, LF.Fav_Data as 'Favorite' FROM [main].[Favourite_Reference] FR INNER JOIN [main].[LOOKUP_USERS] US on FR.UserId = US.Id INNER JOIN [main].[LOOKUP_Favourites] LF on FR.FavouriteID = LF.Id"

                        Dim result = ExecuteQuery(Of FavoriteItem)(PreviousConnection, sqlFetch)

                        ' With no result the loop is skipped, yet the empty transaction is still
                        ' committed.
                        If result IsNot Nothing Then
                            For Each item In result
                                Dim favID = 0
                                ' The anonymous type takes its member names from the item
                                ' properties, so they match the @ placeholders of sqlInsert one
                                ' for one.
                                ExecuteNonQuery(NewConnection, trans, sqlInsert, favID, New With {item.FriendlyName, item.FavType, item.User, item.Browser, item.ExtraData, item.Favorite})
                            Next
                        End If

                        trans.Commit()
                    End Using
                End Using
            End Using

            Return True
        End Function

        Public Overrides Function PostFixTarget() As Boolean
            Return True
        End Function

        Public Overrides Function ValidateTarget() As Boolean

            Using PreviousConnection = factory.GetConnection(provider, GetConnString(SourcePath))
                Using NewConnection = factory.GetConnection(provider, GetConnString(TargetPath))

                    ' Only the raw Favourite_Reference count is compared. With 10 reference rows
                    ' where 2 have no matching user, the copy writes 8 rows and this throws
                    ' "Mapping: Favourite_Reference Favourites has 10 in source and 8 in target".
                    Dim mappings As New Tuple(Of String, String)("Favourite_Reference", "Favourites")

                    Dim countOnPrevious = ExecuteScalar(Of Integer)(PreviousConnection, $"SELECT COUNT(*) FROM {mappings.Item1}")
                    Dim countOnNew = ExecuteScalar(Of Integer)(NewConnection, $"SELECT COUNT(*) FROM {mappings.Item2}")

                    If countOnPrevious <> countOnNew Then
                        Throw New DataAccessLayer.Exceptions.Upgrading.ValidationErrorException($"Mapping: {mappings.Item1} {mappings.Item2} has {countOnPrevious} in source and {countOnNew} in target")
                    End If

                End Using
            End Using

            Return True
        End Function

        ''' <summary>
        ''' SQLite-style connection string with the path inserted as given; each class repeats this
        ''' helper.
        ''' </summary>
        Private Function GetConnString(path As String) As String
            Return $"Data Source={path};Version=3;"
        End Function
    End Class

    ''' <summary>
    ''' Copies the legacy LOG_ tables into the new log tables, resolving user, computer and other
    ''' lookup ids into text, then records the owner key in WHL_Meta.
    ''' </summary>
    Public Class iLog2V1
        Inherits DataAccessLayer.Upgrading.UpgradePath

        ''' <summary>
        ''' Set from ownerKey in the constructor and read only by PostFixTarget.
        ''' </summary>
        Dim OwnerHash As String

        Dim factory As New ConnectionFactory
        Dim translators As New TranslatorFactory
        Const provider = "SQLite"

        Sub New(source As String, target As String, targetSchema As DataAccessLayer.Models.Schema.Schema, ownerKey As String)
            MyBase.New(source, target, targetSchema)

            OwnerHash = ownerKey

        End Sub

        ''' <summary>
        ''' Same checks as the other paths, plus a free-space check on the target drive that throws
        ''' TargetFileSpace when the source file would not fit.
        ''' </summary>
        Public Overrides Function VerifiyTargets() As Boolean
            If TargetAlreadyExists() Then
                Return False
            End If

            If Not SourceAlreadyExists() Then
                Throw New DataAccessLayer.Exceptions.Upgrading.SourceFileInvalidException(SourcePath)
            End If

            CheckTargetDriveHasSpaceForMigration()

            Return True
        End Function

        Public Overrides Function CreateTarget() As Boolean
            Using conn = factory.GetConnection(provider, GetConnString(TargetPath))
                Dim translator = translators.GetTranslator(provider)
                translator.SetConnection(conn)
                translator.CreateSchema(TargetSchema)

            End Using

            Return True
        End Function

        Public Overrides Function PreFixTarget() As Boolean
            Return True
        End Function

        Public Overrides Function CopyData() As Boolean
            Using conn = factory.GetConnection(provider, GetConnString(SourcePath))

                Dim translator = translators.GetTranslator(provider)
                translator.SetConnection(conn)

                ' Read through the translator's schema before ATTACH runs, so it reflects the
                ' source database alone.
                Dim securityTableExists = translator.Schema.ContainsTable("LOG_SecurityLogs")

                Dim attachRows = 0

                ' Attaching the target under the alias CopyTarget lets one statement read main
                ' source tables and write CopyTarget.* tables, so no rows pass through .NET.
                ExecuteNonQuery(conn, $"ATTACH '{TargetPath}' AS {"CopyTarget"}", attachRows)

                ' The transaction's Using sits inside Try, so it is committed or disposed before
                ' the Finally block detaches CopyTarget, and DETACH runs even when a conversion
                ' throws.
                Try

                    ' All conversions share one transaction spanning both databases, so a failure
                    ' in any of them discards every table copied before it.
                    Using trans = StartTrans(conn)
                        ConvertApplications(conn, "CopyTarget")
                        ConvertDelete(conn, "CopyTarget")
                        ConvertPrint(conn, "CopyTarget")
                        ConvertWebsite(conn, "CopyTarget")
                        ConvertWindowCap(conn, "CopyTarget")
                        ConvertViolations(conn, "CopyTarget")

                        ' Older sources without LOG_SecurityLogs simply skip SecurityLogs;
                        ' ValidateTarget does not compare that table either way.
                        If securityTableExists Then
                            ConvertSecurity(conn, "CopyTarget")
                        End If

                        trans.Commit()

                    End Using

                Finally
                    ExecuteNonQuery(conn, $"DETACH '{"CopyTarget"}'", attachRows)

                End Try

            End Using

            Return True
        End Function


        ''' <summary>
        ''' The meta table definition is parsed from DatasourceMetaTable and created on the target.
        ''' The insert names WHL_Meta directly, so that table has to be the one created here. The
        ''' OwningSystem key stores OwnerHash.
        ''' </summary>
        Public Overrides Function PostFixTarget() As Boolean
            Using conn = factory.GetConnection(provider, GetConnString(TargetPath))

                Dim translator = translators.GetTranslator(provider)
                translator.SetConnection(conn)

                Dim table As DataAccessLayer.Models.Schema.Table = DataAccessLayer.Warehousing.SchemaParser.ParseSingleTable(New DataAccessLayer.Warehousing.Datasources.Schemas.DatasourceMetaTable)

                translator.CreateTable(table)

                Dim rows = 0
                ExecuteNonQuery(conn, $"INSERT INTO WHL_Meta (MetaKey, Value) VALUES (@Meta, @Value)", rows, New With {.Meta = DataAccessLayer.Models.Datasources.MetaDataKey.OwningSystem, .Value = OwnerHash})

            End Using

            Return True
        End Function

        ''' <summary>
        ''' Six pairs are compared in list order, with SecurityLogs not among them; the first pair
        ''' whose counts differ throws and the rest are not checked.
        ''' </summary>
        Public Overrides Function ValidateTarget() As Boolean

            Using PreviousConnection = factory.GetConnection(provider, GetConnString(SourcePath))
                Using NewConnection = factory.GetConnection(provider, GetConnString(TargetPath))

                    Dim mappings As New List(Of Tuple(Of String, String))

                    mappings.Add(New Tuple(Of String, String)("LOG_ApplicationLogs", "ApplicationLogs"))
                    mappings.Add(New Tuple(Of String, String)("LOG_DeleteLogs", "DeleteLogs"))
                    mappings.Add(New Tuple(Of String, String)("LOG_PrintLogs", "PrintLogs"))
                    mappings.Add(New Tuple(Of String, String)("LOG_ViolationLogs", "ViolationLogs"))
                    mappings.Add(New Tuple(Of String, String)("LOG_WebsiteLogs", "WebsiteLogs"))
                    mappings.Add(New Tuple(Of String, String)("LOG_WindowLogs", "WindowLogs"))

                    For Each item In mappings

                        Dim countOnPrevious = ExecuteScalar(Of Integer)(PreviousConnection, $"SELECT COUNT(*) FROM {item.Item1}")
                        Dim countOnNew = ExecuteScalar(Of Integer)(NewConnection, $"SELECT COUNT(*) FROM {item.Item2}")

                        If countOnPrevious <> countOnNew Then
                            Throw New DataAccessLayer.Exceptions.Upgrading.ValidationErrorException($"Mapping: {item.Item1} {item.Item2} has {countOnPrevious} in source and {countOnNew} in target")
                        End If
                    Next

                End Using
            End Using

            Return True
        End Function

        ''' <summary>
        ''' INSERT ... SELECT fills columns by position, not by alias, so the SELECT list order must
        ''' follow the insert column list. Dt.Path holds a LOOKUP_Applications id that is replaced
        ''' by its path text. Rows lacking a user, computer or application lookup are dropped by the
        ''' inner joins.
        ''' </summary>
        Private Sub ConvertApplications(conn As IDbConnection, copyTarget As String)
            Dim insert = $"INSERT INTO {copyTarget}.ApplicationLogs (ID, DateOfRecord, Hostname, User, Path)"
            Dim ins = $"SELECT {GetCommonFields()}, La.Path as 'Path' FROM LOG_ApplicationLogs Dt {GetCommonLinkage()} INNER JOIN LOOKUP_Applications La ON La.ID = Dt.Path"

            Dim rows = 0
            ExecuteNonQuery(conn, $"{insert} {ins}", rows)

        End Sub

        ''' <summary>
        ''' Same shape as ConvertApplications, with the path id resolved through
        ''' LOOKUP_DeletedFiles.
        ''' </summary>
        Private Sub ConvertDelete(conn As IDbConnection, copyTarget As String)
            Dim insert = $"INSERT INTO {copyTarget}.DeleteLogs (ID, DateOfRecord, Hostname, User, Path)"
            Dim ins = $"SELECT {GetCommonFields()}, Ld.Path as 'Path' FROM LOG_DeleteLogs Dt {GetCommonLinkage()} INNER JOIN LOOKUP_DeletedFiles Ld ON Ld.ID = Dt.Path"

            Dim rows = 0
            ExecuteNonQuery(conn, $"{insert} {ins}", rows)

        End Sub

        ''' <summary>
        ''' Needs no extra lookup; ColorMono is read into the ColourMono column, and the other print
        ''' columns keep their order.
        ''' </summary>
        Private Sub ConvertPrint(conn As IDbConnection, copyTarget As String)
            Dim insert = $"INSERT INTO {copyTarget}.PrintLogs (ID, DateOfRecord, Hostname, User, DocumentTitle, Printer, ColourMono, Copies, Pages, PaperSize)"
            Dim ins = $"SELECT {GetCommonFields()}, DocumentTitle, Printer, ColorMono as 'ColourMono', Copies, Pages, PaperSize FROM LOG_PrintLogs Dt {GetCommonLinkage()}"

            Dim rows = 0
            ExecuteNonQuery(conn, $"{insert} {ins}", rows)

        End Sub

        ''' <summary>
        ''' Only called when the source has LOG_SecurityLogs; Action and ExtraInfo are copied
        ''' unchanged.
        ''' </summary>
        Private Sub ConvertSecurity(conn As IDbConnection, copyTarget As String)
            Dim insert = $"INSERT INTO {copyTarget}.SecurityLogs (ID, DateOfRecord, Hostname, User, Action, ExtraInfo)"
            Dim ins = $"SELECT {GetCommonFields()}, Action, ExtraInfo FROM LOG_SecurityLogs Dt {GetCommonLinkage()}"

            Dim rows = 0
            ExecuteNonQuery(conn, $"{insert} {ins}", rows)

        End Sub

        ''' <summary>
        ''' Dt.URL holds a LOOKUP_Websites id that is swapped for the URL text.
        ''' </summary>
        Private Sub ConvertWebsite(conn As IDbConnection, copyTarget As String)
            Dim insert = $"INSERT INTO {copyTarget}.WebsiteLogs (ID, DateOfRecord, Hostname, User, URL)"
            Dim ins = $"SELECT {GetCommonFields()}, Lw.URL FROM LOG_WebsiteLogs Dt {GetCommonLinkage()} INNER JOIN LOOKUP_Websites Lw ON Lw.ID = Dt.URL"

            Dim rows = 0
            ExecuteNonQuery(conn, $"{insert} {ins}", rows)

        End Sub

        ''' <summary>
        ''' The caption id is resolved through LOOKUP_WindowCaption, while Status is copied as
        ''' stored.
        ''' </summary>
        Private Sub ConvertWindowCap(conn As IDbConnection, copyTarget As String)
            Dim insert = $"INSERT INTO {copyTarget}.WindowLogs (ID, DateOfRecord, Hostname, User, WindowCaption, Status)"
            Dim ins = $"SELECT {GetCommonFields()}, Lw.WindowCaption, Status FROM LOG_WindowLogs Dt {GetCommonLinkage()} INNER JOIN LOOKUP_WindowCaption Lw ON Lw.ID = Dt.WindowCaption"

            Dim rows = 0
            ExecuteNonQuery(conn, $"{insert} {ins}", rows)
        End Sub

        ''' <summary>
        ''' Eleven columns follow the four common ones on both sides, and they line up by position.
        ''' ScreenshotMD5, VioStatus and VioType land in ScreenshotHash, ViolationStatus and
        ''' ViolationType. The description join comes before the common linkage, which makes no
        ''' difference for inner joins.
        ''' </summary>
        Private Sub ConvertViolations(conn As IDbConnection, copyTarget As String)
            Dim insert = $"INSERT INTO {copyTarget}.ViolationLogs (ID, DateOfRecord, Hostname, User, Reason, ScreenshotLocation, VideoLocation, Severity, Notes, Trigger, PolicyName, ScreenshotHash,ViolationStatus, ViolationType, Definition)"
            Dim ins = $"SELECT {GetCommonFields()}, Reason, ScreenshotLocation, VideoLocation, Severity, Notes, Trigger, PolicyName, ScreenshotMD5 as 'ScreenshotHash', VioStatus as 'ViolationStatus', VioType as 'ViolationType', ViD.Definition as 'Definition' FROM LOG_ViolationLogs Dt INNER JOIN LOOKUP_VioDescription ViD ON ViD.ID = Dt.DefinitionLookup {GetCommonLinkage()}"

            Dim rows = 0
            ExecuteNonQuery(conn, $"{insert} {ins}", rows)
        End Sub

        ''' <summary>
        ''' Same SQLite connection string helper as the other paths.
        ''' </summary>
        Private Function GetConnString(path As String) As String
            Return $"Data Source={path};Version=3;"
        End Function

        Private Sub CheckTargetDriveHasSpaceForMigration()

            ' Takes the first two characters as the drive, so "D:\Data\new.db" gives "D:". This
            ' assumes TargetPath starts with a drive letter.
            Dim drive = TargetPath.Substring(0, 2)

            Dim driveSpace As New Helpers.DriveSpace(drive)

            ' FreeSpaceBytes is read below, after this call.
            driveSpace.GetFreeSpace()

            ' 500*1024*1024 is 524,288,000, which still fits in Integer before widening to ULong.
            Dim buffer As ULong = 500 * 1024 * 1024 'half a Gig buffer

            Dim fi As New FileInfo(SourcePath)

            Dim len As ULong = fi.Length

            Dim availableSpace As ULong = 0
            ' The comparison guards the ULong subtraction against underflow. When free space does
            ' not exceed the buffer, availableSpace stays 0, and then any non-empty source throws.
            If driveSpace.FreeSpaceBytes > buffer Then
                availableSpace = driveSpace.FreeSpaceBytes - buffer
            End If

            ' With 2,000,000,000 bytes free, 1,475,712,000 are available, so a 1,600,000,000-byte
            ' source throws while a 1,000,000,000-byte one passes.
            If availableSpace < len Then
                Throw New DataAccessLayer.Exceptions.Upgrading.TargetFileSpace(driveSpace.Path, len, availableSpace)
            End If

        End Sub

        ''' <summary>
        ''' The four columns that open every SELECT, in the same order as the first four insert
        ''' columns: ID, DateOfRecord, Hostname, User.
        ''' </summary>
        Private Function GetCommonFields() As String
            Return $"Dt.ID, {GetCompositeDateTime()}, Lc.ComputerName as 'Hostname', Lu.Username as 'User'"
        End Function

        ''' <summary>
        ''' Padded with spaces on both sides so it can sit between other fragments. It expects the
        ''' source alias Dt with User and Computer id columns.
        ''' </summary>
        Private Function GetCommonLinkage() As String
            Return " INNER JOIN LOOKUP_Users Lu ON Lu.ID = Dt.User INNER JOIN LOOKUP_Computers Lc ON Lc.ID = Dt.Computer "
        End Function

        ''' <summary>
        ''' SQLite's || joins DateOfLog, a space and TimeOfLog into one text value; if either part
        ''' is NULL, the whole result is NULL.
        ''' </summary>
        Private Function GetCompositeDateTime() As String
            Return "(DateOfLog || ' ' || TimeOfLog) DateOfRecord"
        End Function
    End Class

    ''' <summary>
    ''' Works on the target Groups table and on the datasources listed in a catalog under
    ''' cataLocation rather than on SourcePath. Verification, fixes and validation all just return
    ''' True.
    ''' </summary>
    Public Class iLog2V2
        Inherits DataAccessLayer.Upgrading.UpgradePath

        Dim OwnerHash As String

        Dim factory As New ConnectionFactory
        Dim translators As New TranslatorFactory
        Const provider = "SQLite"

        ''' <summary>
        ''' Must be set before CopyData runs, because GetCataPathLocation combines it with "text".
        ''' </summary>
        Public cataLocation As String

        ''' <summary>
        ''' Written by CopyData and read by every per-table update when it inserts the group link
        ''' row.
        ''' </summary>
        Dim CreatedGroupId As Integer = 0

        Public Sub New(source As String, target As String, targetSchema As DataAccessLayer.Models.Schema.Schema)
            MyBase.New(source, target, targetSchema)
        End Sub

        ''' <summary>
        ''' No existence checks are made, so this path proceeds whether or not the target file
        ''' exists.
        ''' </summary>
        Public Overrides Function VerifiyTargets() As Boolean
            Return True
        End Function

        Public Overrides Function CreateTarget() As Boolean
            Using conn = factory.GetConnection(provider, GetConnString(TargetPath))
                Dim translator = translators.GetTranslator(provider)
                translator.SetConnection(conn)
                translator.CreateSchema(TargetSchema)

            End Using

            Return True
        End Function

        Public Overrides Function PreFixTarget() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The group id is needed first. A value below 1 returns False before any datasource is
        ''' touched.
        ''' </summary>
        Public Overrides Function CopyData() As Boolean
            CreatedGroupId = CreateGroupDataIfNotExits()

            If CreatedGroupId < 1 Then Return False
            CreateLogs()
            Return True
        End Function

        Public Overrides Function PostFixTarget() As Boolean
            Return True
        End Function

        Public Overrides Function ValidateTarget() As Boolean
            Return True
        End Function

        Private Function GetConnString(path As String) As String
            Return $"Data Source={path};Version=3;"
        End Function

        Private Sub CreateLogs()
            ' The catalog is read from the "text" folder under cataLocation, with the file name
            ' "cata.logs".
            Dim DatasourceManager As DataAccessLayer.Warehousing.Datasources.DatasourceManager = New DataAccessLayer.Warehousing.Datasources.DatasourceManager(GetCataPathLocation(), "cata.logs")
            Dim datasources As IEnumerable(Of DataAccessLayer.Warehousing.Datasources.Datasource) = DatasourceManager.Datasources

            For Each source In datasources
                ' Datasources without a connection string are skipped. Each of the others gets its
                ' own SQLite connection, which is disposed once its seven tables are done.
                If source.ConnectionString Is Nothing Then Continue For
                Using dataSource = factory.GetConnection(provider, source.ConnectionString.ConnectionString)
                    CreateLogsForDataSource(dataSource)
                End Using
            Next

        End Sub

        ''' <summary>
        ''' Each of the seven tables is handled separately in this fixed order, so each one that has
        ''' unstamped rows gets its own CommonId.
        ''' </summary>
        Private Sub CreateLogsForDataSource(dataSource As IDbConnection)
            UpdateCommonIdForLogsForTableForDatasource(dataSource, "ApplicationLogs")
            UpdateCommonIdForLogsForTableForDatasource(dataSource, "DeleteLogs")
            UpdateCommonIdForLogsForTableForDatasource(dataSource, "PrintLogs")
            UpdateCommonIdForLogsForTableForDatasource(dataSource, "SecurityLogs")
            UpdateCommonIdForLogsForTableForDatasource(dataSource, "ViolationLogs")
            UpdateCommonIdForLogsForTableForDatasource(dataSource, "WindowLogs")
            UpdateCommonIdForLogsForTableForDatasource(dataSource, "WebsiteLogs")
        End Sub
        ''' <summary>
        ''' When no row has a NULL CommonID, nothing is written, so re-running only touches rows
        ''' still unstamped. Otherwise one CommonFieldsLogs row is created, all NULL rows in the
        ''' table get that id, and one GroupToCommonId row links it to CreatedGroupId. For example,
        ''' 3 unstamped ApplicationLogs rows share a single id and one link row. The statements run
        ''' without a transaction, so each one that succeeds stays applied if a later one throws.
        ''' </summary>
        Private Sub UpdateCommonIdForLogsForTableForDatasource(dataSource As IDbConnection, table As String)
            Dim sqlFetchDodgies As String = $"select ID from {table} where CommonID is null"
            Dim dodgies As IEnumerable(Of LogResult) = ExecuteQuery(Of LogResult)(dataSource, sqlFetchDodgies)
            If dodgies Is Nothing Then Return
            If dodgies.Count = 0 Then Return

            Dim commonIdForRecord As Integer = CreateCommonIdForToday(dataSource)
            If commonIdForRecord < 1 Then Return
            Dim rows = 0
            Dim sqlsql As String = $"update {table} set CommonID = {commonIdForRecord} where CommonID is null"
            ExecuteNonQuery(dataSource, sqlsql, rows)


            Dim sqlCommonGroupLinkage As String = $"insert into GroupToCommonId (DateOfRecord, GroupId, CommonId) values (DateTime('now'), {CreatedGroupId},{commonIdForRecord})"
            ExecuteNonQuery(dataSource, sqlCommonGroupLinkage, rows)



        End Sub
        ''' <summary>
        ''' Inserts one CommonFieldsLogs row and returns whatever value rows holds after
        ''' ExecuteNonQuery; the caller stops when it is below 1.
        ''' </summary>
        Private Function CreateCommonIdForToday(ByVal dataSource As IDbConnection) As Integer
            Dim rows As Integer = 0
            ExecuteNonQuery(dataSource, "insert into CommonFieldsLogs (DateOfRecord) values (DateTime('now'))", rows)
            Return rows
        End Function
        ''' <summary>
        ''' Looks for the group whose GroupGuid is 'ENTIRENETWORK' and returns the first match's ID.
        ''' Otherwise it inserts that group and returns the value returnId holds after
        ''' ExecuteNonQuery. The Return inside Using still disposes the connection.
        ''' </summary>
        Private Function CreateGroupDataIfNotExits() As Integer
            Using conn = factory.GetConnection(provider, GetConnString(TargetPath))
                Dim returnId As Integer = 0
                Dim sqlFetchGroupData As String = "select ID from Groups where GroupGuid = 'ENTIRENETWORK'"
                Dim defaultGroup As IEnumerable(Of GroupItem) = ExecuteQuery(Of GroupItem)(conn, sqlFetchGroupData)
                If defaultGroup Is Nothing OrElse defaultGroup.Count = 0 Then
                    'create default group. 
                    Dim sqlInsertGroupData As String = GetInsertToGroupTableString()
                    ExecuteNonQuery(conn, sqlInsertGroupData, returnId)
                Else
                    returnId = defaultGroup(0).ID

                End If
                Return returnId
            End Using
        End Function
        ''' <summary>
        ''' Fixed values for the default group: GUID 'ENTIRENETWORK', name 'Entire Network',
        ''' GroupType 0.
        ''' </summary>
        Private Function GetInsertToGroupTableString() As String
            Return $"insert into Groups (GroupGuid, GroupName, GroupType) values ('ENTIRENETWORK', 'Entire Network', 0)"

        End Function


        ''' <summary>
        ''' On Windows, a cataLocation of "C:\Cata" becomes "C:\Cata\text\", with the trailing
        ''' separator added.
        ''' </summary>
        Private Function GetCataPathLocation() As String
            Return IO.Path.Combine(cataLocation, "text") & IO.Path.DirectorySeparatorChar
        End Function

        ''' <summary>
        ''' Row shape for the unstamped-row query, which selects only ID; the caller only counts the
        ''' rows.
        ''' </summary>
        Private Class LogResult

            Public Property ID As Integer
            Public Property DateOfRecord As String

        End Class
    End Class

    ''' <summary>
    ''' Copies SHARP users, issues and the issue-to-user links into the new tables, renaming columns
    ''' through SELECT aliases.
    ''' </summary>
    Public Class SharpDataV1
        Inherits DataAccessLayer.Upgrading.UpgradePath

        Dim factory As New ConnectionFactory
        Dim translators As New TranslatorFactory
        Const provider = "SQLite"

        Sub New(source As String, target As String, targetSchema As DataAccessLayer.Models.Schema.Schema)
            MyBase.New(source, target, targetSchema)
        End Sub

        Public Overrides Function VerifiyTargets() As Boolean
            If TargetAlreadyExists() Then
                Return False
            End If

            If Not SourceAlreadyExists() Then
                Throw New DataAccessLayer.Exceptions.Upgrading.SourceFileInvalidException(SourcePath)
            End If

            Return True
        End Function

        Public Overrides Function CreateTarget() As Boolean
            Using conn = factory.GetConnection(provider, GetConnString(TargetPath))
                Dim translator = translators.GetTranslator(provider)
                translator.SetConnection(conn)
                translator.CreateSchema(TargetSchema)
            End Using

            Return True
        End Function

        Public Overrides Function PreFixTarget() As Boolean
            Return True
        End Function

        Public Overrides Function CopyData() As Boolean
            Using PreviousConnection = factory.GetConnection(provider, GetConnString(SourcePath))
                Using NewConnection = factory.GetConnection(provider, GetConnString(TargetPath))
                    Dim translator = translators.GetTranslator(provider)
                    translator.SetConnection(PreviousConnection)

                    Using trans = StartTrans(NewConnection)

                        Dim sqlInsertUser = "INSERT INTO SharpUsers (ID, Username) VALUES (@ID, @Username)"
                        Dim sqlFetchUser = "SELECT UserID as 'ID', username as 'Username' FROM SHARP_users"

                        ' Without a mapping, each SharpUserItem itself is handed to
                        ' ExecuteNonQuery as the parameter object.
                        TransferData(Of SharpUserItem)(PreviousConnection, NewConnection, trans, sqlFetchUser, sqlInsertUser)

                        Dim sqlInsertIssue = "INSERT INTO SharpIssues (ID, Issue, CreatedDate, ContactDetails, Category, SubCategory, Severity, Status, IsRead, Notes) VALUES (@ID, @Issue, @CreatedDate, @ContactDetails, @Category, @SubCategory, @Severity, @Status, @IsRead, @Notes) "
                        Dim sqlFetchIssue = "SELECT IssueID as 'ID', IssueContent as 'Issue', contactDetails as 'ContactDetails', catagory as 'Category', subcat as 'SubCategory', createdDate as 'CreatedDate', severity as 'Severity', status as 'Status', beenRead as 'IsRead', notes as 'Notes' FROM SHARP_Issues"

                        ' Projects each issue into an anonymous object whose member names equal
                        ' the @ placeholders in sqlInsertIssue.
                        Dim issueMapping As Func(Of SharpIssueItem, Object) = Function(item) New With {item.ID, item.Issue, item.CreatedDate, item.ContactDetails, item.Category, item.SubCategory, item.Severity, item.Status, item.IsRead, item.Notes}

                        TransferData(Of SharpIssueItem)(PreviousConnection, NewConnection, trans, sqlFetchIssue, sqlInsertIssue, issueMapping)

                        Dim sqlInsertIssueToUser = "INSERT INTO SharpUsersToIssues (IssueID, UserID) VALUES (@IssueID, @UserID)"
                        Dim sqlFetchIssueToUser = "SELECT issue_id as 'IssueID', user_id as 'UserID' FROM SHARP_issue_to_user"

                        TransferData(Of SharpUsersToIssuesTable)(PreviousConnection, NewConnection, trans, sqlFetchIssueToUser, sqlInsertIssueToUser)

                        ' Users, issues and links are inserted in that order under one target
                        ' transaction, and Commit is reached only if all three transfers succeed.
                        trans.Commit()
                    End Using
                End Using
            End Using

            Return True
        End Function

        Public Overrides Function PostFixTarget() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Three pairs are compared; the first count mismatch throws and stops the remaining
        ''' checks.
        ''' </summary>
        Public Overrides Function ValidateTarget() As Boolean

            Using PreviousConnection = factory.GetConnection(provider, GetConnString(SourcePath))
                Using NewConnection = factory.GetConnection(provider, GetConnString(TargetPath))

                    Dim mappings As New List(Of Tuple(Of String, String))

                    mappings.Add(New Tuple(Of String, String)("SHARP_Issues", "SharpIssues"))
                    mappings.Add(New Tuple(Of String, String)("SHARP_Issue_to_user", "SharpUsersToIssues"))
                    mappings.Add(New Tuple(Of String, String)("SHARP_users", "SharpUsers"))

                    For Each item In mappings

                        Dim countOnPrevious = ExecuteScalar(Of Integer)(PreviousConnection, $"SELECT COUNT(*) FROM {item.Item1}")
                        Dim countOnNew = ExecuteScalar(Of Integer)(NewConnection, $"SELECT COUNT(*) FROM {item.Item2}")

                        If countOnPrevious <> countOnNew Then
                            Throw New DataAccessLayer.Exceptions.Upgrading.ValidationErrorException($"Mapping: {item.Item1} {item.Item2} has {countOnPrevious} in source and {countOnNew} in target")
                        End If
                    Next

                End Using
            End Using

            Return True
        End Function

        Private Function GetConnString(path As String) As String
            Return $"Data Source={path};Version=3;"
        End Function

        ''' <summary>
        ''' Reads every row of fetchSQL from the source, then inserts them one by one on the target
        ''' inside trans. The optional mapping chooses what object supplies the parameters, and a
        ''' Nothing result inserts nothing.
        ''' </summary>
        Private Sub TransferData(Of T)(source As IDbConnection, target As IDbConnection, trans As IDbTransaction, fetchSQL As String, insertSQL As String, Optional mapping As Func(Of T, Object) = Nothing)
            Dim issueData = ExecuteQuery(Of T)(source, fetchSQL)

            If issueData IsNot Nothing Then
                For Each item In issueData
                    ExecuteNonQuery(target, trans, insertSQL, If(mapping Is Nothing, item, mapping.Invoke(item)))
                Next
            End If
        End Sub


    End Class

End Namespace
