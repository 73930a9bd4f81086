Imports System.Reflection
Imports DataAccessLayer.Models.QueueObjects.DataManipulation
Imports DataAccessLayer.Models.QueueObjects.QueryOperations
Imports log4net

Namespace DataAccess.Repositories
    ''' <summary>
    ''' A <see cref="CommonLogRow"/> acts as a common table that holds commonly used properties/columns 
    ''' for the main tables, i.e. StartTimeLogs, AppPathLogs, AppTitleLogs, URLLogs,
    ''' SearchLogs and WebActionsLogs.
    ''' Since each <see cref="CommonLogRow"/> shares a synchronised ID between main logs, CommonIdProvider
    ''' acts as a Singleton to ensure that only one instance ever exists. 
    ''' </summary>
    Public Class CommonIdProvider
        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)

        ''' <summary>
        ''' -1 means no id has been read yet. The first call then loads the stored maximum instead
        ''' of inserting a row.
        ''' </summary>
        Private _currentId As Object = -1
        Private ReadOnly _currentIdMutex As New Object()

        Private Shared _provider As CommonIdProvider = Nothing
        Private Shared ReadOnly _providerLock As New Object()

        Public Shared ReadOnly Property Generator As CommonIdProvider
            Get
                ' Checked again inside the lock so that threads racing past the first test still
                ' create one instance, and so subscribe to the datasource event only once.
                If _provider Is Nothing Then
                    SyncLock _providerLock
                        If _provider Is Nothing Then
                            _provider = New CommonIdProvider
                        End If
                    End SyncLock
                End If
                Return _provider
            End Get
        End Property

        Sub New()
            ' for event registration upon initialisation
            WarehouseLogs.WHLLayer.SubscribeToDatasourceBecomeActiveEvent(AddressOf DatasourceBecameActive)
        End Sub

        Public Function CreateCommonLogRowId(ByVal queueAction As Action(Of DataOperation)) As Int32
            SyncLock _currentIdMutex
                ' The first call returns the stored maximum itself and queues nothing. Each later
                ' call increments and queues an insert, all under the lock so ids stay unique and
                ' in order. E.g. with a stored maximum of 41, the first call returns 41 and the
                ' next returns 42.
                If _currentId = -1 Then
                    ' it's our first run, calculate the current id
                    GetInitialCommonId()
                    Log.Info("Starting CommonID: " & _currentId)
                Else
                    ' increment the current common id and insert a new record in the common table
                    _currentId += 1
                    ' The insert is handed to queueAction rather than run here, so the row may be
                    ' written after the id is returned.
                    Dim commonParams = Mappings.LoggingParameters.GetParametersForCommonFieldsLog()
                    Dim op As New DataOperation("CommonFieldsLogs", commonParams)
                    queueAction.Invoke(op)
                End If
                Return _currentId
            End SyncLock
        End Function

        Private Sub GetInitialCommonId()
            ' Asks every attached source for MAX(CommonId) across the full date range.
            Dim op As New SimpleQueryOperation("GroupToCommonId")
            op.BindingType = GetType(Int64?)
            op.Fields.AddField("MAX(CommonId)")
            op.Start = Date.MinValue
            op.End = Date.MaxValue
            Dim result = WarehouseLogs.ExecuteQueryAsync(op).Result
            ' A source result that cannot be converted to Int64 counts as 0. At least one result
            ' is needed, because Max on an empty sequence throws.
            Dim commonId = result.Select(Function(maxIdFromShard)
                                             Dim maxId As Int64
                                             Try
                                                 maxId = CType(maxIdFromShard, Int64)
                                             Catch ex As Exception
                                                 maxId = 0
                                             End Try
                                             Return maxId
                                         End Function).Max()
            ' Keeps the id from moving backwards when a new source holds a lower maximum, e.g.
            ' current 120 and a new source maximum of 80 keeps 120.
            _currentId = Math.Max(commonId, _currentId)
        End Sub

        ''' <summary>
        ''' In case if a new datasource becomes active while the program is running,
        ''' then ensure that Common ID generation begins from the previously attached datasource,
        ''' if the new Common ID is lower than before.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub DatasourceBecameActive()
            ' This is the same lock as CreateCommonLogRowId, so no id is handed out while the
            ' maximum is being re-read.
            SyncLock _currentIdMutex
                GetInitialCommonId()
                Log.Info("New datasource added. CommonID now begins from: " & _currentId)
            End SyncLock
        End Sub
    End Class
End Namespace
