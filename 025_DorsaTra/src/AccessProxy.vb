Imports DorsaTra.DataAccess
Imports DorsaTra.DataAccess.Schema
Imports System
Imports System.IO
Imports DataAccessLayer.Warehousing
Imports DataAccessLayer.Warehousing.Warehouse
Imports DorsaTra.DataAccess.EventLogging
Imports Utilities
Imports DorsaTra.Helpers
Imports DorsaTra.Definitions
Imports SecurityExtensions.Hashing

Public Class AccessProxy

    Private m_favouritesDBInterface As FavoritesHighLevelAPI

    Private m_sharpDBInterface As SharpHighLevelAPI

    Private m_groupsDBInterface As GroupsHighLevelAPI

    Private m_iLogDataDBInterface As iLogHighLevelAPI

    Private m_iLogQueryDBInterface As iLogQueryHighLevelAPI

    Private m_iLogReportDBInterface As iLogReportQueryHighLevelAPI

    Private m_iLogUpdateDBInterface As iLogUpdateHighLevelAPI

    Private m_dataMigration As Migration

    Private m_backupManager As BackupManager

    Private m_archiveManager As ArchiveManager

    Private m_eventLog As New EventLogFile()

    Private m_enableBackups As Boolean = True
    Private m_archiveLimitDays As Int32 = 30
    Private m_useFullIntegrityCheck As Boolean = False
    Private m_useDataCache As Boolean = True

    Private m_queryTimeout As Int32 = 60

#Region "DataAccessAPI"

    Public ReadOnly Property FavoritesDataAccess As FavoritesHighLevelAPI
        Get
            Return m_favouritesDBInterface
        End Get
    End Property

    Public ReadOnly Property SharpDataAccess As SharpHighLevelAPI
        Get
            Return m_sharpDBInterface
        End Get
    End Property

    Public ReadOnly Property GroupsDataAccess As GroupsHighLevelAPI
        Get
            Return m_groupsDBInterface
        End Get
    End Property

    Public Property iLogDataAccess As iLogHighLevelAPI
        Get
            Return m_iLogDataDBInterface
        End Get
        Set(value As iLogHighLevelAPI)
            m_iLogDataDBInterface = value
        End Set
    End Property

    Public ReadOnly Property iLogQueryAccess As iLogQueryHighLevelAPI
        Get
            Return m_iLogQueryDBInterface
        End Get
    End Property

    Public ReadOnly Property iLogReportAccess As iLogReportQueryHighLevelAPI
        Get
            Return m_iLogReportDBInterface
        End Get
    End Property

    Public ReadOnly Property iLogUpdateAccess As iLogUpdateHighLevelAPI
        Get
            Return m_iLogUpdateDBInterface
        End Get
    End Property

    Public ReadOnly Property MigrationAccess As Migration
        Get
            Return m_dataMigration
        End Get
    End Property

    Public ReadOnly Property EventLog As EventLogFile
        Get
            Return m_eventLog
        End Get
    End Property

#End Region

    Public ReadOnly Property BackupManager As BackupManager
        Get
            Return m_backupManager
        End Get
    End Property

    Public ReadOnly Property ArchiveManager As ArchiveManager
        Get
            Return m_archiveManager
        End Get
    End Property

    ''' <summary>
    ''' Reads the registry on every access. The first read with no WHL_Ownerkey value generates a
    ''' random hash and stores it, and later reads return the stored value, so the warehouse and
    ''' every migration get the same hash.
    ''' </summary>
    Private ReadOnly Property OwnerHashWHL As String
        Get
            Dim key As String = RegistryHelper.GetValue(Of String)("WHL_Ownerkey")
            If key Is Nothing Then
                m_OwnerHashWHL = SHA512Builder.GenerateRandomHash()
                RegistryHelper.SetValue("WHL_Ownerkey", m_OwnerHashWHL)
            Else
                m_OwnerHashWHL = key
            End If
            Return m_OwnerHashWHL
        End Get
    End Property

    ''' <summary>
    ''' Registry flags count only when stored as Int32. A value of 1 means True and any other
    ''' integer means False. A missing or non-integer value keeps the field default.
    ''' </summary>
    Public Sub New()
        'Check for warehouse specific options
        Dim cacheObj As Object = RegistryHelper.GetValue(Of Object)("WHL_UseFullCheck")
        If cacheObj IsNot Nothing AndAlso TypeOf (cacheObj) Is Int32 Then
            m_useFullIntegrityCheck = IIf(cacheObj = 1, True, False)
        End If

        Dim backupObj As Object = RegistryHelper.GetValue(Of Object)("WHL_EnableBackups")
        If backupObj IsNot Nothing AndAlso TypeOf (backupObj) Is Int32 Then
            m_enableBackups = IIf(backupObj = 1, True, False)
        End If

        Dim cacheEnabledObj As Object = RegistryHelper.GetValue(Of Object)("WHL_EnableCache")
        If cacheEnabledObj IsNot Nothing AndAlso TypeOf (cacheEnabledObj) Is Int32 Then
            m_useDataCache = IIf(cacheEnabledObj = 1, True, False)
        End If

        ' Only 1 to 30 days is accepted. Zero, negatives and anything above 30 keep the 30-day
        ' default, so the archive interval can be shortened but never lengthened.
        Dim limitValue As Int32 = RegistryHelper.GetValue(Of Int32)("WHL_ArchiveDayLimit")
        If limitValue <> 0 Then
            If limitValue > 0 And limitValue <= 30 Then
                m_archiveLimitDays = limitValue
            End If
        End If

        ' The timeout can only be raised. With the 60-second default, a stored 45 is ignored and a
        ' stored 120 is used.
        Dim timeoutValue As Int32 = RegistryHelper.GetValue(Of Int32)("WHL_QueryTimeout")
        If timeoutValue <> 0 Then
            If timeoutValue > m_queryTimeout Then
                m_queryTimeout = timeoutValue
            End If
        End If
    End Sub

    ''' <summary>
    ''' m_dataMigration is assigned only in PerformDataUpgrades, so this and UpgradeILog need
    ''' DALStartup to have run first.
    ''' </summary>
    Public Sub PerformDataUpgradeLogs()
        m_dataMigration.MigrateLocalILog(OwnerHashWHL)
    End Sub

    ''' <summary>
    ''' Paths below are combined from m_FileLocation and a name, so the folder should
    ''' be given without a trailing separator.
    ''' </summary>
    Public Sub DALStartup(fileLocation As String)
        m_FileLocation = fileLocation
        'Create the event log.
        m_eventLog.FileLocation = Path.Combine(m_FileLocation, "DataAccessLog.log")

        'This must go first as other APIs are dependent upon the structure of the DB engine
        'All table structure changes should be done in this method
        PerformDataUpgrades()

        'Setup datasources and initialise the Warehouse API
        InitialiseWarehouse()

        'Initialise high level API, this is straight warehouse API interface (will also include transformation).
        InitialiseDataAccessAPI()

    End Sub

    Public Sub UpgradeILog(sourcePath As String, targetPath As String)
        m_dataMigration.MigrateiLogData(OwnerHashWHL, sourcePath, targetPath)
    End Sub

    Private Sub InitialiseWarehouse()

        ' This is the same registry-backed owner hash that the migrations receive.
        Dim config As WarehouseConfig = New WarehouseConfig() With {
            .OwnerHash = OwnerHashWHL
        }

        config.SetSchema(iLog2.iLogVersion2.GetSchema())
        config.UseStrictIntegrityCheck = m_useFullIntegrityCheck
        config.QueryTimeout = m_queryTimeout

        WarehouseLogs.InitialiseLayer(config, m_FileLocation)

    End Sub

    Private m_FileLocation As String
    Private Sub PerformDataUpgrades()
        'Initialise migration class for logs, sharp and favorites data upgrades.
        m_dataMigration = New Migration(m_FileLocation)

        'Event handlers for upgrade logging
        'The data upgrade operations require extensive logging, due to the size of data
        'Manual logging is required to update the user with progress reports.
        AddHandler m_dataMigration.UpgradeOperationQueued, AddressOf HandleEvent
        AddHandler m_dataMigration.UpgradeOperationCompleted, AddressOf HandleEvent
        AddHandler m_dataMigration.UpgradeOperationStatusChanged, AddressOf HandleEvent

        'Favorites data migration
        m_dataMigration.MigrateFavoritesData()

        'Sharp issues data migration
        m_dataMigration.MigrateSharpData()

        'iLog2 ilog file upgrades
        m_dataMigration.MigrateiLog2Data()

    End Sub

    ''' <summary>
    ''' The provider delegates are read into the backup manager at this point, so they must be
    ''' assigned before DALStartup. Assigning them later does not reach the backup manager. Only
    ''' DeleteExpiredSharpIssues reads LogRetentionProvider again at call time.
    ''' </summary>
    Private Sub InitialiseDataAccessAPI()
        ' Initialise the data access API objects, 
        m_favouritesDBInterface = New FavoritesHighLevelAPI(m_FileLocation)
        m_sharpDBInterface = New SharpHighLevelAPI(m_FileLocation)
        m_groupsDBInterface = New GroupsHighLevelAPI(m_FileLocation)
        m_iLogDataDBInterface = New iLogHighLevelAPI(m_FileLocation)

        m_iLogQueryDBInterface = New iLogQueryHighLevelAPI()
        m_iLogReportDBInterface = New iLogReportQueryHighLevelAPI()
        m_iLogUpdateDBInterface = New iLogUpdateHighLevelAPI()

        'Begin backup manager
        m_backupManager = New BackupManager(AddressOf GetFilesForBackup)
        m_backupManager.BackupFilePath = Path.Combine(m_FileLocation, "Backup")
        m_backupManager.Enabled = m_enableBackups
        AddHandler m_backupManager.BackupCompleted, AddressOf HandleEvent
        AddHandler m_backupManager.BackupStarted, AddressOf HandleEvent
        AddHandler m_backupManager.TrimmedBackupFolder, AddressOf HandleBackupTrimEvent

        'Current retention limit.
        'Needs to look at the registry key governing the existing time span allowed. 
        'The backup manager will use this value to calculate its referendeces for backup
        m_backupManager.LogRetentionProvider = LogRetentionProvider


        'File log path
        m_backupManager.LogPathProvider = LogPathProvider

        m_backupManager.RefreshVideoRecordingsIndexProvider = RefreshVideoRecordingsIndexProvider

        'remove any issues that were not deleted from the DB
        m_backupManager.DeleteExpiredSharpIssuesProvider = AddressOf DeleteExpiredSharpIssues

        ' The archive manager is configured but not enabled here. It schedules nothing until a
        ' caller sets Enabled, and LastArchiveTime should be set before that.
        m_archiveManager = New ArchiveManager()
        m_archiveManager.FileLocation = m_FileLocation
        m_archiveManager.DaysInterval = m_archiveLimitDays
        AddHandler m_archiveManager.ArchiveCompleted, AddressOf HandleEvent

        'Set the common Log Row Id
        iLogDataAccess.CreateCommonLogRowId()

        'Setup the StaticData cache and then begin caching in background
        Caching.CommonDataCache.Enabled = m_useDataCache
        ' With caching off, the cache is only flagged disabled and nothing is rebuilt.
        If m_useDataCache Then
            Caching.CommonDataCache.RebuildAll(Path.Combine(m_FileLocation, "text") & Path.DirectorySeparatorChar)
        End If
    End Sub

    ''' <summary>
    ''' Removes issues older than the retention window. With 30 days of retention, everything before
    ''' now minus 30 days is deleted, and 0 days deletes up to the present moment.
    ''' LogRetentionProvider must be set, or Invoke fails on Nothing.
    ''' </summary>
    Private Sub DeleteExpiredSharpIssues()
        Dim retentionDays As Integer = LogRetentionProvider.Invoke()
        Dim deleteUpTo = DateTime.Now - TimeSpan.FromDays(retentionDays)
        m_sharpDBInterface.DeleteExpiredIssues(deleteUpTo)
    End Sub

    Private Function GetFilesForBackup() As IEnumerable(Of String)
        ' Only these three fixed files are backed up. The ilog2 files created by archiving are not
        ' in the list.
        Dim files = New List(Of String) From {"favData.iLogData", "groupData.iLogData", "sharpData.iLogData"}
        Return From file In files Select Path.Combine(m_FileLocation, file)
    End Function

    Private Sub HandleEvent(ev As EventBase)
        m_eventLog.AddEvent(ev)
    End Sub

    ''' <summary>
    ''' A trim reports several paths at once, and each path becomes its own event-log entry.
    ''' </summary>
    Private Sub HandleBackupTrimEvent(filePaths As IEnumerable(Of String))
        For Each filePath In filePaths
            HandleEvent(New BackupFolderTrimmedEvent(filePath))
        Next
    End Sub

    ''' <summary>
    ''' This owner hash is used for all warehouse data access
    ''' </summary>
    ''' <remarks>If this is changed all access to existing data will be lost. Persistent storgae must be implemented.</remarks>
    Private m_OwnerHashWHL As String

    ''' <summary>
    ''' Provides access to the current log retention in days.
    ''' </summary>
    Dim _LogRetentionProvider As System.Func(Of Integer)
    Public Property LogRetentionProvider As Func(Of Integer)
        Get
            Return _LogRetentionProvider
        End Get
        Set(value As Func(Of Integer))
            _LogRetentionProvider = value
        End Set
    End Property

    ''' <summary>
    ''' Provides access to the current log path for both the iLog file logger & the sharp log files.
    ''' </summary>
    Dim _LogPathProvider As System.Func(Of String)
    Public Property LogPathProvider As Func(Of String)
        Get
            Return _LogPathProvider
        End Get
        Set(value As Func(Of String))
            _LogPathProvider = value
        End Set
    End Property

    ''' <summary>
    ''' Delegate for triggering the indexer to refresh all video recordings.
    ''' </summary>
    Dim _RefreshVideoRecordingsIndexProvider As System.Action
    Public Property RefreshVideoRecordingsIndexProvider As System.Action
        Get
            Return _RefreshVideoRecordingsIndexProvider
        End Get
        Set(value As System.Action)
            _RefreshVideoRecordingsIndexProvider = value
        End Set
    End Property


End Class
