' Runs scheduled and on-demand log backups, each followed by retention-based expiry. An interval
' timer, started or stopped through Enabled, calls OnIntervalHit, which raises BackupStarted, zips
' the files from the constructor's callback into BackupFilePath, trims old automatic archives and
' then runs expiry. Expiry deletes expired files, invokes the video-refresh and issue-deletion
' providers, then asks the warehouse layer to expire data; its completion callback logs the
' results and starts a vacuum. If any expiry or vacuum result failed with an SQLite exception, one
' retry of that operation is scheduled an hour later, guarded by a per-operation flag. The
' provider properties must be set before expiry runs, as they are invoked directly.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports DataAccessLayer.Models.QueueObjects.DataOperations
Imports DorsaTra.DataAccess.EventLogging
Imports DorsaTra.Scheduling
Imports log4net
Imports Utilities

Public Class BackupManager

#Region "Private Static Members"

	Private Shared ReadOnly Log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

#End Region

#Region "Delegates"

	''' <summary>
	''' Supplies the paths to place in each archive.
	''' </summary>
	Public Delegate Function GetFilesToBackup() As IEnumerable(Of String)

#End Region

#Region "Public Events"

	''' <summary>
	''' Raised with the full paths of automatic archives deleted by TrimArchiveFolder.
	''' </summary>
	Public Event TrimmedBackupFolder(pathsRemoved As IEnumerable(Of String))

	''' <summary>
	''' Raised once per CreateArchive call, whether the backup completed, reported another status or
	''' threw.
	''' </summary>
	Public Event BackupCompleted(completedEvent As BackupOperationEvent)

	Public Event BackupStarted(completedEvent As BackupStartedEvent)

#End Region

#Region "Public Callbacks"

	''' <summary>
	''' Defaults to DataExpiryComplete, which is also what PerformExpiryDisabledCallback calls; a
	''' replacement takes over the vacuum and retry chain only if it starts them itself.
	''' </summary>
	Public Property PerformDataExpiryCallback As Action(Of DataAccessLayer.Models.QueueObjects.DataOperations.Expiry.ExpiryResult)
	Public Property VacuumCompleteCallback As Action(Of DataAccessLayer.Models.QueueObjects.DataOperations.Vacuum.VacuumResult)

#End Region

#Region "Members"

	Private m_enabled As Boolean
	Private m_intervalTimer As IntervalTimer
	Private m_getFilesCallback As GetFilesToBackup
	''' <summary>
	''' Set while an hour-delayed expiry retry is pending, so further lock failures do not queue
	''' more retries; cleared after the retry's PerformExpiry returns.
	''' </summary>
	Private expirationRetryScheduled As Boolean = False
	Private vacuumRetryScheduled As Boolean = False

#End Region

#Region "Public Properties"

	Public Property Enabled As Boolean
		Get
			Return m_enabled
		End Get
		Set(value As Boolean)
			' Every assignment re-applies the state to the timer, even when the value is
			' unchanged.
			m_enabled = value
			Initialise()
		End Set
	End Property

#End Region

#Region "Properties"
	''' <summary>
	''' Number of automatic archive files kept by TrimArchiveFolder; it counts files, not calendar
	''' days.
	''' </summary>
	Public Property DaysToRetain As Integer = 5
	Public ReadOnly Property NextBackupDate As DateTime
		Get
			Return m_intervalTimer.NextInterval
		End Get
	End Property
	Public Property BackupFilePath As String
	Public Property LogRetentionProvider As Func(Of Integer)
	Public Property LogPathProvider As Func(Of String)
	Public Property RefreshVideoRecordingsIndexProvider As Action
	Public Property DeleteExpiredSharpIssuesProvider As Action
#End Region

#Region "Constructors"
	Public Sub New()
		' Without a files callback, backups create the folder but produce no archive and no
		' BackupCompleted event.
		Me.New(Nothing)
	End Sub

	Public Sub New(getFilesFunction As GetFilesToBackup)
		' Store the callback
		m_getFilesCallback = getFilesFunction

		' Create the timer
		m_enabled = False
		m_intervalTimer = New IntervalTimer()
		' Timer ticks run OnIntervalHit, the automatic backup path.
		AddHandler m_intervalTimer.IntervalTimeout, AddressOf OnIntervalHit

		'set up the callback for data expiry
		Me.PerformDataExpiryCallback = AddressOf DataExpiryComplete

		'set up the callback for vacuuming
		Me.VacuumCompleteCallback = AddressOf VacuumComplete
	End Sub
#End Region

#Region "Expiry & Vacuum Completion Functions"

	Public Overridable Sub DataExpiryComplete(results As DataAccessLayer.Models.QueueObjects.DataOperations.Expiry.ExpiryResult)
		Log.Info(String.Format("Removed {0} Entries", results.RowsDeleted))
		For Each item In results.Results
			If Not IsNothing(item.Failure) Then
				Log.Error(String.Format("Exception deleting database '{0}': {1}", item.DatabaseName, item.Failure.ToString()))
			End If
		Next

		RescheduleExpiryIfResultsContainDatabaseLockException(results)

		' The vacuum runs after every expiry result, including lock failures; any retry is
		' scheduled separately.
		PerformVacuum()
	End Sub

	Private Sub RescheduleExpiryIfResultsContainDatabaseLockException(results As DataAccessLayer.Models.QueueObjects.DataOperations.Expiry.ExpiryResult)
		' Lock failures are recognised by comparing the exception's full type name as a string, so
		' any SQLiteException counts, not only lock errors.
		Dim resultsContainDatabaseLockException As Boolean = results.Results.Any(Function(result)
																					 Return Not IsNothing(result.Failure) AndAlso
																			 result.Failure.GetType().FullName = "System.Data.SQLite.SQLiteException"
																				 End Function)

		If resultsContainDatabaseLockException Then
			ScheduleRetryOfExpiry()
		End If
	end sub

	private sub ScheduleRetryOfExpiry()
		If expirationRetryScheduled then
			return
		End If

		' The flag is set before the task starts, so another failing result in the meantime
		' returns at the check above.
		expirationRetryScheduled = true
		Log.Info("Rescheduling Data Expiry due to database lock.")
		Task.Run(Sub()
					 ' Blocks a thread-pool thread for one hour, then reruns the whole expiry,
					 ' which again reaches DataExpiryComplete through the callback.
					 Thread.Sleep(TimeSpan.FromHours(1))
					 PerformExpiry()
					 expirationRetryScheduled = False
				 End Sub)
	End Sub


	Public Sub PerformVacuum()
		DataAccess.WarehouseLogs.PerformVacuum(Me.VacuumCompleteCallback)
	End Sub

	Public Overridable Sub VacuumComplete(results As DataAccessLayer.Models.QueueObjects.DataOperations.Vacuum.VacuumResult)
		' Counts results without a failure; for example, three results with one failure log "2 of
		' 3".
		Dim vacuumedCount = 0
		For Each item In results.Results
			If Not IsNothing(item.Failure) Then
				Log.Error(String.Format("Exception vacuuming database '{0}': {1}", item.DatabaseName, item.Failure.ToString()))
			Else
				vacuumedCount += 1
			End If
		Next

		RescheduleVacuumIfResultsContainDatabaseLockException(results)

		Log.Info("Database vacuum complete. " + vacuumedCount.ToString + " of " & results.Results.Count & " database results processed ok.")
	End Sub

	Private Sub RescheduleVacuumIfResultsContainDatabaseLockException(results As DataAccessLayer.Models.QueueObjects.DataOperations.Vacuum.VacuumResult)
		Dim resultsContainDatabaseLockException As Boolean = results.Results.Any(Function(result)
																					 Return Not IsNothing(result.Failure) AndAlso
																			 result.Failure.GetType().FullName = "System.Data.SQLite.SQLiteException"
																				 End Function)

		If resultsContainDatabaseLockException Then
			ScheduleRetryOfVacuum()
		End If
	End Sub

	Private Sub ScheduleRetryOfVacuum()
		If vacuumRetryScheduled Then
			Return
		End If

		vacuumRetryScheduled = True
		' Same one-hour single retry as ScheduleRetryOfExpiry, but only the vacuum reruns, not
		' expiry.
		Task.Run(Sub()
					 Thread.Sleep(TimeSpan.FromHours(1))
					 PerformVacuum()
					 vacuumRetryScheduled = False
				 End Sub)
	End Sub

#End Region

#Region "Public Functions"

	Public Async Sub DoBackupNow()
		'First raise back up started event
		RaiseEvent BackupStarted(New BackupStartedEvent(False))

		' Manual archives use the ManualArchive_ prefix and pass False, so TrimArchiveFolder,
		' whose pattern matches only BackupArchive_ files, never removes them.
		Await PerformBackup(GetArchiveNowName(), False)
		PerformExpiry()
	End Sub

#End Region

#Region "Private Functions"

	Private Sub Initialise()
		' Start of stop the timer depending on enabled state
		m_intervalTimer.Enabled = m_enabled
	End Sub

	Private Function GetArchiveNowName() As String
		' The name holds only the date, so a second manual backup on the same day targets the same
		' path.
		Return String.Format("ManualArchive_{0}.zip", DateTime.Now.ToString("yyyy-MM-dd"))
	End Function

	Private Function GetAutoArchiveName() As String
		Return String.Format("BackupArchive_{0}.zip", DateTime.Now.ToString("yyyy-MM-dd"))
	End Function

#End Region

#Region "Private Event Functions"

	Public Sub OnIntervalHit()
		'First raise back up started event
		RaiseEvent BackupStarted(New BackupStartedEvent(True))

		PerformBackupAndExpiryAsync()
	End Sub

	Public Async Sub PerformBackupAndExpiryAsync()
		Await PerformBackup(GetAutoArchiveName(), True)
		PerformExpiry()
	End Sub

	Public Async Function PerformBackup(archiveName As String, trimfolder As Boolean) As Task
		CreateBackupDirectoryIfNotExists()

		' With no files callback, the folder is created but nothing is archived.
		If Not m_getFilesCallback Is Nothing Then
			'Get the list of files to backup
			Dim fileList = m_getFilesCallback()

			'Create the archive file
			Await CreateArchive(fileList, archiveName)
			' Trimming follows even a failed archive, since CreateArchive's result is not checked
			' here.
			If trimfolder Then TrimArchiveFolder()
		End If
	End Function
	Public Overridable Sub PerformExpiry()
		' A retention of zero or less disables expiry; with 7, files and data older than 7 days
		' are expired.
		Dim retention = LogRetentionProvider.Invoke()

		If ExpiryDisabled(retention) Then
			' Disabled expiry still reports an ExpiryDisabled result, so the completion callback
			' still runs.
			PerformExpiryDisabledCallback()
			Return
		End If

		PerformExpiredFileDeletion(retention)
		DeleteExpiredSharpIssues()
		'Perform data expiry
		DataAccess.WarehouseLogs.PerformDataExpiry(TimeSpan.FromDays(retention),
										   Me.PerformDataExpiryCallback)
	End Sub

	Public Overridable Sub PerformExpiredFileDeletion(retention As Integer)
		Dim getLogsPath = LogPathProvider
		Dim refreshVideos = RefreshVideoRecordingsIndexProvider
		Dim logsPath As String = getLogsPath.Invoke()

		' The deletor combines its sub-folders onto these paths itself.
		Dim deletor As New ExpiredFileDeletor("C:\Program Files (x86)\Taltetra Solutions Ltd\Taltetra Server\") With {
			.ServerPath = System.AppDomain.CurrentDomain.BaseDirectory,
			.LogsPath = logsPath,
			.RetentionPeriod = TimeSpan.FromDays(retention)
		}

		' The refresh provider runs only after PerformDeletion returns.
		deletor.PerformDeletion()
		refreshVideos.Invoke()
	End Sub

	Private Sub DeleteExpiredSharpIssues()
		DeleteExpiredSharpIssuesProvider.Invoke()
	End Sub

	Private Sub PerformExpiryDisabledCallback()
		PerformDataExpiryCallback.Invoke(New DataAccessLayer.Models.QueueObjects.DataOperations.Expiry.ExpiryResult() With {
								  .ResultStatus = DataAccessLayer.Models.QueueObjects.DataOperations.Expiry.ExpiryOpResult.ExpiryDisabled
								  })
	End Sub

	Private Shared Function ExpiryDisabled(retention As Integer) As Boolean
		Return retention <= 0
	End Function

	Private Sub CreateBackupDirectoryIfNotExists()
		' CreateDirectory also creates any missing parent folders.
		If Not Directory.Exists(BackupFilePath) Then Directory.CreateDirectory(BackupFilePath)
	End Sub

	Private Async Function CreateArchive(filePathList As IEnumerable(Of String), archiveName As String) As Task(Of Boolean)
		Dim success As Boolean = False
		Dim perfResult As DataAccessLayer.Models.QueueObjects.DataOperations.BackupResult = Nothing

		'Computer bad practice alert
		Try
			'Create a zip file in the backup souce folder and add each log file
			perfResult = Await DataAccess.WarehouseLogs.PerformDataBackupAsync(Path.Combine(BackupFilePath, archiveName),
																			   filePathList)
			' Only Completed counts as success; any other status is logged together with its
			' failure, if one is given.
			success = (perfResult.ResultStatus = DataAccessLayer.Models.QueueObjects.DataOperations.BackupOpResult.Completed)

			If Not success Then
				Log.Error("Backup operation failed: " & perfResult.ResultStatus.ToString())
				If perfResult.Failure IsNot Nothing Then
					Log.Error("Failure details: ", perfResult.Failure)
				End If
			End If
		Catch ex As Exception
			Log.Error("Error creating backup archive", ex)
			' A thrown exception becomes an OperationFailed result, so the event below still has a
			' status and failure to report.
			perfResult = New DataAccessLayer.Models.QueueObjects.DataOperations.BackupResult(DataAccessLayer.Models.QueueObjects.DataOperations.BackupOpResult.OperationFailed) With {.Failure = ex}
		End Try

		'Raise the back up operation completed event
		RaiseEvent BackupCompleted(New BackupOperationEvent(success,
															perfResult.ResultStatus,
															perfResult.Failure,
															perfResult.ElapsedTimeMS,
															archiveName))
		Return success
	End Function

	Private Sub TrimArchiveFolder()
		'Sort the backup files and delete them if necessary
		Dim backupFiles = Directory.GetFiles(BackupFilePath, "BackupArchive_*.zip")

		Dim backupFileInfo As New List(Of FileInfo)
		Dim filePath As String
		For Each filePath In backupFiles
			backupFileInfo.Add(New FileInfo(filePath))
		Next

		' With DaysToRetain at 5 and 8 matching archives, the 3 oldest by creation time are
		' deleted; with 5 or fewer, nothing is deleted and no event is raised.
		If backupFileInfo.Count > DaysToRetain Then
			'sort by created date and delete logs
			Dim toDelete = From x In backupFileInfo.OrderBy(Function(x) x.CreationTime).Take(backupFileInfo.Count - DaysToRetain)
						   Select x.FullName

			For Each backup In toDelete
				File.Delete(backup)
			Next

			'raise the trimmed back up folder event
			RaiseEvent TrimmedBackupFolder(toDelete)
		End If
	End Sub

#End Region

End Class
