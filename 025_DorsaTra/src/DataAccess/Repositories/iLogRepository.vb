' Collects log records into per-table batches and hands them to the warehouse layer on a 30-second
' timer. The Mappings helpers turn client and security logs into DataOperations, and only client
' logs also feed CommonDataCache with date, hostname and user. Every path that adds an operation
' goes through AddOperationToInternalQueue, including the common-ID generator callback and the
' group-to-common-ID record. That method merges parameter sets into one BulkDataOperation per
' table. The timer callback takes the same lock, queues every batch and clears the dictionary.
Imports DataAccessLayer.Models.QueueObjects.DataManipulation
Imports DataAccessLayer.Queries.CommandBuilder.Conditions
Imports Utilities

Namespace DataAccess.Repositories
    Public Class iLogRepository

        ''' <summary>
        ''' Keyed by table name, each entry gathers parameter sets until the next flush. The
        ''' dictionary is also the lock shared by enqueuing threads and the timer callback.
        ''' </summary>
        Private operationCollection As New Dictionary(Of String, BulkDataOperation)

        Private WithEvents operationCounter As Timers.Timer

        Public Sub New()
            ' The interval is 30000 ms. System.Timers.Timer repeats by default, so
            ' ProcessOperations runs every 30 seconds on a thread-pool thread.
            operationCounter = New Timers.Timer(30000)
            operationCounter.Start()
        End Sub

        Public Sub AddLogToDatabase(clientLog As DTO.ClientLog)
            Dim newOperation = CreateDataOperationFromLog(clientLog)
            UpdateLocalCache(newOperation)
            AddOperationToInternalQueue(newOperation)
        End Sub

        Public Function CreateCommonLogRowId() As Integer
            ' The generator receives AddOperationToInternalQueue as a callback, so whatever
            ' operations it produces join the same batches.
            Return CommonIdProvider.Generator.CreateCommonLogRowId(AddressOf AddOperationToInternalQueue)
        End Function

        Public Sub CreateSingleGroupToCommonIdRecord(commonId As Integer, ByVal group As ClientLogGroup)
            Dim op As DataOperation = New DataOperation("GroupToCommonId", Mappings.LoggingParameters.GetParametersForGroupToCommonIdLog(commonId, group.RowId), 0)
            AddOperationToInternalQueue(op)
        End Sub

        Public Sub AddSecuirtyLogToDatabase(securityLog As DTO.SecurityLog)
            Dim newOperation = CreateDataOperationFromLog(securityLog)
            AddOperationToInternalQueue(newOperation)
        End Sub

        Private Sub UpdateLocalCache(dataOp As DataOperation)
            ' Expects Parameters to be a Dictionary(Of String, Object) holding DateOfRecord,
            ' Hostname and User. A different type or a missing key throws here, before the
            ' operation is queued.
            Caching.CommonDataCache.AddNewDate(CDate(CType(dataOp.Parameters, Dictionary(Of String, Object))("DateOfRecord")))
            Caching.CommonDataCache.AddNewComputer(CStr(CType(dataOp.Parameters, Dictionary(Of String, Object))("Hostname")))
            Caching.CommonDataCache.AddNewUser(CStr(CType(dataOp.Parameters, Dictionary(Of String, Object))("User")))
        End Sub

#Region "Dataop builders"
        Private Function CreateDataOperationFromLog(ByVal clientLog As DTO.ClientLog) As DataOperation
            Dim parameters As Dictionary(Of String, Object) = Mappings.LoggingParameters.GetParametersForLogType(clientLog)

            Dim targetTable As String = Mappings.LoggingParameters.GetTableNameFromLogType(clientLog.LogData.LogType)

            Return New DataOperation(targetTable, parameters, 0)
        End Function

        Private Function CreateDataOperationFromLog(ByVal secuirtyLog As DTO.SecurityLog) As DataOperation
            Dim parameters As Dictionary(Of String, Object) = Mappings.SecurityLoggingParameters.GetParametersForLogType(secuirtyLog)

            Dim targetTable As String = Mappings.SecurityLoggingParameters.GetTableNameForSecurityLog()

            Return New DataOperation(targetTable, parameters, 0)
        End Function
#End Region

        Private Sub AddOperationToInternalQueue(ByVal op As DataOperation)
            Debug.Print("Adding operation for table '" & op.Table & "' to bulk queue")
            SyncLock operationCollection
                If Not operationCollection.ContainsKey(op.Table) Then
                    Dim bulkOperation As New BulkDataOperation
                    bulkOperation.Table = op.Table
                    operationCollection.Add(bulkOperation.Table, bulkOperation)
                End If
                ' Example: three logs for the same table inside one 30-second window become one
                ' BulkDataOperation with three parameter sets.
                operationCollection(op.Table).AddParameterSet(op.Parameters)
            End SyncLock
        End Sub

        Private Sub ProcessOperations(sender As Object, e As Timers.ElapsedEventArgs) Handles operationCounter.Elapsed
            SyncLock operationCollection
                For Each bulkop In operationCollection.Values
                    WarehouseLogs.WHLLayer.QueueOperation(bulkop, False)
                Next
                ' The clear happens only after every batch has been handed on. New operations wait
                ' on the lock meanwhile, so none are lost between queuing and clearing.
                operationCollection.Clear()
            End SyncLock
        End Sub
    End Class
End Namespace
