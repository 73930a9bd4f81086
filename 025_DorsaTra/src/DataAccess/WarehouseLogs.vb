Imports DataAccessLayer
Imports DataAccessLayer.Warehousing
Imports DataAccessLayer.Warehousing.Datasources
Imports DataAccessLayer.Models.Queries
Imports DataAccessLayer.Models.QueueObjects
Imports DataAccessLayer.Models.QueueObjects.DataOperations
Imports DataAccessLayer.Models.QueueObjects.DataOperations.Expiry
Imports DataAccessLayer.Models.QueueObjects.DataManipulation
Imports DataAccessLayer.Models.QueueObjects.QueryOperations

Imports DorsaTra.DataAccess.StoredProcedures

Imports log4net
Imports System.IO
Imports System.Threading

Namespace DataAccess
Public Module WarehouseLogs

#Region "Declarations"
    Private m_cataLogLocation As String
    Public m_accessLayer As AccessLayer
    Private m_accessLayerWatcher As Analysis.Watcher

    Private m_failedOpRetryHandler As RetryHandler

    Public Event OperationFailed(failure As Exception)
    Public Event DatasourceValidationFailed(datasourceName As String, failure As Exception)

#End Region

#Region "Accessors"

    Public ReadOnly Property WHLLayer As AccessLayer
        Get
            Return m_accessLayer
        End Get
    End Property

    Public ReadOnly Property WHLAnalysisService As Analysis.Watcher
        Get
            Return m_accessLayerWatcher
        End Get
    End Property

#End Region

#Region "Notification Handling"
#End Region

#Region "Initialisation & Clean up"
    Public Sub InitialiseLayer(ByVal warehousingConfig As WarehouseConfig, ByVal location As String)

        ' A location of C:\Data gives C:\Data\text\ with a trailing separator. The same folder is
        ' later used to rebuild the common data cache.
        m_cataLogLocation = Path.Combine(location, "text") & Path.DirectorySeparatorChar
        If Not Directory.Exists(m_cataLogLocation) Then Directory.CreateDirectory(m_cataLogLocation)
        m_failedOpRetryHandler = New RetryHandler(300000)

        'This simply ensures we avoid JIT problems by registering every possible function upfront
        StoredProcedureManager.RegisterAllProcedures()

        m_accessLayer = New AccessLayer(m_cataLogLocation)
        'Set the warehouse configuration
        m_accessLayer.SetWarehousingConfig(warehousingConfig)

        ' Handlers and the retry callback are attached before Startup, so events raised while
        ' starting up still reach this module.
        AddHandler m_accessLayer.DatasourceFailedValidation, AddressOf OnDatasourceValidationFailed
        AddHandler m_accessLayer.DatasourceSchemaResolved, AddressOf OnDatasourceSchemaResolved
        AddHandler m_accessLayer.OperationFailed, AddressOf OnOperationFailed
        AddHandler m_accessLayer.QueueSuspending, AddressOf OnQueueSuspending
        AddHandler m_accessLayer.ObjectProcessed, AddressOf OnObjectProcessed

        m_failedOpRetryHandler.InitialiseRetryHandler(AddressOf m_accessLayer.RetryFailed)
        m_accessLayer.Startup()

        'Instantiate the Watcher
        m_accessLayerWatcher = New Analysis.Watcher(m_accessLayer)
    End Sub
#End Region

#Region "Public Functions - Admin"

    ''' <summary>
    ''' Queue a new datasource to be created
    ''' </summary>
    ''' <param name="filepath">The filepath to add as a new datasource</param>
    ''' <returns>String denoting the datasource's ID</returns>
    Public Function AddNewActiveDatasource(ByVal filepath As String) As String

        ' The name is "iLog " followed by a new 36-character GUID, so each call produces a
        ' distinct datasource name, even for the same file.
        Dim DatasourceName As String = String.Format("iLog {0}", Guid.NewGuid().ToString())
        Dim newDSOperation As New AddNewActiveDatasourceOperation()

        ' A file path of C:\logs\a.db gives "Data Source=C:\logs\a.db;Version=3;".
        newDSOperation.ConnectionString = New DatasourceConnectionString(DatasourceName, String.Format("Data Source={0};Version=3;", filepath), "SQLite")
        newDSOperation.Name = DatasourceName

        WHLLayer.QueueOperation(newDSOperation, False)

        Return DatasourceName
    End Function

    ''' <summary>
    ''' Queue a new datasource to be created
    ''' </summary>
    ''' <param name="datasourceName">The name of the datasource to create</param>
    ''' <returns>True or False depending whether the datasource is created successfully</returns>
    Public Function AddNewDatasource(ByVal datasourceName As String, path As String) As Boolean
        Dim opObject As New AddDatasourceOperation()

        opObject.ConnectionString = New DatasourceConnectionString(datasourceName, String.Format("Data Source={0};Version=3;", path), "SQLite")
        opObject.Name = datasourceName

        WHLLayer.QueueOperation(opObject, False)

        ' True is returned once the operation is queued. It does not report whether the datasource
        ' was created.
        Return True
    End Function

    Public Function UpdateMetaStatsInfoForDatasource(ByVal datasourceName As String) As Boolean
        ' This isn't async because the process of obtaining it, blocks the main thread anyway.
        Dim opObject As UpdateDatasourceStatsOperation = New UpdateDatasourceStatsOperation()

        opObject.Name = datasourceName

        WHLLayer.QueueOperation(opObject, False)

        Return True
    End Function

    ''' <summary>
    ''' Selects a datasource to take ownership of all new logs to be synced
    ''' </summary>
    ''' <param name="newActiveName">Datasource name</param>
    ''' <returns>True or False depending whether the datasource is set active successfully</returns>
    Public Function SetNewActiveDatasource(ByVal newActiveName As String) As Boolean
        Dim opObject As DesignateActiveDatasourceOperation = New DesignateActiveDatasourceOperation()

        opObject.ActiveDatasource = newActiveName

        WHLLayer.QueueOperation(opObject, True)

        ' As with the other admin calls, True means only that the request was queued.
        Return True
    End Function

    ''' <summary>
    ''' Remove a datasource and all associated data with it
    ''' </summary>
    Public Function RemoveDatasource(ByVal name As String) As Boolean
        Dim opObject As RemoveDatasourceOperation = New RemoveDatasourceOperation()

        opObject.Name = name

        WHLLayer.QueueOperation(opObject, True)

        Return True
    End Function

#End Region

#Region "Public Functions - Data Operations"

    ''' <summary>
    ''' Queue a query to be processed on futures. Returns the results
    ''' </summary>
    ''' <param name="query">Brand new query</param>
    Public Async Function ExecuteQueryAsync(query As SimpleQueryOperation) As Task(Of IEnumerable(Of Object))

        Return Await WarehouseLogs.ExecuteQueryInternallyAsync(query)

    End Function

    Public Sub ExecuteQuery(query As SimpleQueryOperation)

        ' Stat reporting follows the watcher's setting at the moment of queueing, not when the
        ' query runs.
        query.EnableStatReporting = WarehouseLogs.WHLAnalysisService.IsEnabled
        ' Nothing is awaited here; results reach the caller only through the query's own callback.
        WarehouseLogs.WHLLayer.QueueOperation(query, True)

    End Sub

    ''' <summary>
    ''' Queue an insert/update/delete for processing on futures. Returns the rowid of the modified row
    ''' </summary>
    Public Function ExecuteDataOperationAsync(operation As DataOperation) As Integer

        Return WarehouseLogs.ExecuteDataOperationInternally(operation)

    End Function

    Public Async Function ExecuteStoredProcedureAsync(query As ComplexQueryOperation) As Task(Of IEnumerable(Of Object))

        Return Await WarehouseLogs.ExecuteQueryInternallyAsync(query)

    End Function

    Public Async Function PerformDataBackupAsync(targetZipPath As [String], paths As IEnumerable(Of [String])) As Task(Of BackupResult)

        Dim opObject As PerformBackupOperation = Nothing
        Dim toreturn As BackupResult = Nothing

        opObject = New PerformBackupOperation()
        opObject.AdditionalPaths = paths
        opObject.BackupPath = targetZipPath

        ' The semaphore is disposed only after the await returns, so the callback's Release always
        ' happens before disposal.
        Using [synclock] = New SemaphoreSlim(0, 1)
            'Pass in a callback into the operation to notify us
            opObject.BackupCompleteCallback =
                    Sub(result As BackupResult)
                        toreturn = result
                        [synclock].Release()
                    End Sub

            'Send 'er off
            WarehouseLogs.WHLLayer.QueueOperation(opObject, False)

            ' The semaphore starts at zero, so this await only finishes once the backup callback
            ' releases it. The callback must run exactly once: a second Release on a maximum count
            ' of 1 throws SemaphoreFullException, and no call leaves the caller waiting forever.
            Await [synclock].WaitAsync
        End Using

        Return toreturn
    End Function

    Public Sub PerformDataExpiry(Lifetime As TimeSpan, Callback As Action(Of ExpiryResult))

        ' Static means this list is built once and the same instance is handed to every expiry
        ' operation. Changing Tables on one operation changes it for all later ones.
        Static CachedExpiringTables As List(Of [String]) = New List(Of [String])({
                                                                                "ApplicationLogs",
                                                                                "CommonFieldsLogs",
                                                                                "DeleteLogs",
                                                                                "GroupToCommonId",
                                                                                "PrintLogs",
                                                                                "SecurityLogs",
                                                                                "ViolationLogs",
                                                                                "WebsiteLogs",
                                                                                "WindowLogs"
                                                                                })
        Dim opObject As PerformExpiryOperation

        opObject = New PerformExpiryOperation() With {
                .RetentionSpan = Lifetime,
                .Tables = CachedExpiringTables,
                .ExpiryCompleteCallback = Callback
            }

        WarehouseLogs.m_accessLayer.QueueOperation(opObject, False)

    End Sub

    Public Sub PerformVacuum(Callback As Action(Of Vacuum.VacuumResult))

        Dim opObject As New Vacuum.PerformVacuumOperation

        opObject.VacuumCompleteCallback = Callback

        WarehouseLogs.m_accessLayer.QueueOperation(opObject, False)

    End Sub


    ''' <summary>
    ''' The operation is queued as given, so any completion callback must already be set by the
    ''' caller.
    ''' </summary>
    Public Sub PerformDataBackup(backupOp As PerformBackupOperation)

        WarehouseLogs.WHLLayer.QueueOperation(backupOp, False)

    End Sub

#End Region

#Region "Private Methods"

    Private Async Function ExecuteQueryInternallyAsync(ByVal query As IQuery) As Task(Of IEnumerable(Of Object))

        Dim results As IEnumerable(Of Object)

        query.EnableStatReporting = WarehouseLogs.WHLAnalysisService.IsEnabled

        results = New List(Of Object)

        Using [synclock] = New SemaphoreSlim(0, 1)
            query.QueryCallback =
                    Sub(result As IQueryResult)
                        ' Results are taken only for the Complete and CompleteWithPartialFailure states. Any
                        ' other state returns the empty list created above, so an empty result
                        ' does not prove the query ran.
                        If (result.OverallResult = QueryResultState.Complete) Or (result.OverallResult = QueryResultState.CompleteWithPartialFailure) Then
                            results = result.Results
                        End If
                        [synclock].Release()
                    End Sub

            WarehouseLogs.WHLLayer.QueueOperation(query, True)

            'This blocks until the Results below are released by the function above
            Await [synclock].WaitAsync
        End Using

        Return results

    End Function

    Private Function ExecuteDataOperationInternally(ByVal operation As DataOperation) As Integer

        'We expect an ID to be returned
        Dim returnedRowID As Integer = -1

        Using [synclock] = New SemaphoreSlim(0, 1)
            'Pass in a callback into the operation to notify us
            operation.DataOperationCallback =
                    Sub(result As IDataOperationResult)
                        returnedRowID = result.ReturnedRowId
                        [synclock].Release()
                    End Sub

            'Send 'er off
            WarehouseLogs.WHLLayer.QueueOperation(operation, False)

            'This blocks until the Results below are released by the function above
            [synclock].Wait()
        End Using

        Return returnedRowID

    End Function

    Private Sub OnDatasourceValidationFailed(sender As Object, e As DataAccessLayer.EventArgs.DatasourceValidationFailureEventArgs)
        RaiseEvent DatasourceValidationFailed(e.DatasourceName, e.Failure)
    End Sub

    Private Sub OnDatasourceSchemaResolved(sender As Object, e As DataAccessLayer.EventArgs.DatasourceEventArgs)
    End Sub

    Private Sub OnObjectProcessed(sender As Object, e As DataAccessLayer.EventArgs.ObjectQueueEventArgs)

        'Some procs, we need to rebuild the cache
        Select Case e.ObjectType
            Case ObjectTypes.AddNewUserOperation, ObjectTypes.AddNewGroupOperation, ObjectTypes.AddNewPatientOperation, ObjectTypes.AddNewStaffOperation
                ' After these four operation types the whole common cache is rebuilt from the
                ' catalogue folder.
                DorsaTra.DataAccess.Caching.CommonDataCache.RebuildAll(m_cataLogLocation)

        End Select

    End Sub

    Private Sub OnOperationFailed(sender As Object, e As DataAccessLayer.EventArgs.OperationFailedEventArgs)
        ' Listeners are told of the failure before retries are switched on.
        RaiseEvent OperationFailed(e.Failure)

        m_failedOpRetryHandler.EnableRetryHandler = True

    End Sub

    Private Sub OnQueueSuspending(sender As Object, e As System.EventArgs)
        ' Retries are switched off when the queue suspends and switched on again only by the next
        ' failed operation.
        m_failedOpRetryHandler.EnableRetryHandler = False
    End Sub

#End Region

End Module
End Namespace
