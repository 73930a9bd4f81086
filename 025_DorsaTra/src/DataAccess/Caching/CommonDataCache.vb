' Keeps in-memory lists of distinct computer names, user names and log dates so callers can read
' them without querying the log store. RebuildAll starts a background rebuild that runs three
' queries in turn through one AccessLayer, waiting on each through WaitForResult. Each lookup is
' then replaced with its de-duplicated, sorted result. The AddNew methods append single entries
' between rebuilds when the value is not already present. Enabled gates both adding and starting a
' rebuild, a lock-guarded flag lets one rebuild run at a time, and Ready reports whether the last
' rebuild finished.
Imports System.Reflection
Imports System.Threading
Imports DataAccessLayer
Imports DataAccessLayer.Models.Queries
Imports DataAccessLayer.Models.QueueObjects
Imports DataAccessLayer.Models.QueueObjects.QueryOperations
Imports DorsaTra.DataAccess.DTO.QueryResults
Imports log4net

Namespace DataAccess.Caching
    Public Module CommonDataCache

        Private ReadOnly Log As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod.DeclaringType)

        'Needs storage
        ''' <summary>
        ''' Whether to use the cache in the first place.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Enabled As Boolean

        'Cached variables
        Private m_ComputerLookup As New DataLookupCache(Of DistinctComputer)
        Private m_UserLookup As New DataLookupCache(Of DistinctUsername)
        Private m_DateLookup As New DataLookupCache(Of DistinctDateResult)

        'Data getters
        ''' <summary>
        ''' Returns all stored computer names
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Computers As IEnumerable(Of DistinctComputer)
            Get
                ' Returns the lookup's current contents even when Ready is False, so during a
                ' rebuild Dates may already hold new data while Computers and Users still hold the
                ' previous data.
                Return m_ComputerLookup.Data
            End Get
        End Property
        ''' <summary>
        ''' Returns all stored user names.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Users As IEnumerable(Of DistinctUsername)
            Get
                Return m_UserLookup.Data
            End Get
        End Property
        ''' <summary>
        ''' Returns all stored dates.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Dates As IEnumerable(Of DistinctDateResult)
            Get
                Return m_DateLookup.Data
            End Get
        End Property

        Private m_dataAccessApi As New iLogQueryHighLevelAPI
        ''' <summary>
        ''' Set only under m_rebuildLock when a rebuild starts and cleared in RebuildAllTask's
        ''' Finally; while it is True, further rebuild requests are dropped.
        ''' </summary>
        Dim m_rebuildingCache As Boolean = False
        Dim m_builtCache As Boolean = False
        Private ReadOnly m_rebuildLock As New Object

        ''' <summary>
        ''' Returns true if the cached log data is fully populated. This could take a while depending on the amount of log data.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Ready As Boolean
            Get
                ' Stays False from the start of a rebuild until all three lookups are rebuilt, and
                ' stays False after a failed rebuild until a later one succeeds.
                Return Enabled AndAlso m_builtCache
            End Get
        End Property

        Public Sub AddNewDate(newDate As Date)
            ' When Enabled is False, this call and the other AddNew calls do nothing.
            If Enabled Then
                ' Formatting to yyyy-MM-dd drops the time of day, so two values on the same day
                ' give the same DateOfLog string.
                Dim newDateObj As New DistinctDateResult With {
                    .DateOfLog = newDate.ToString("yyyy-MM-dd")
                }
                ' Duplicates are skipped, so calling this again with the same day adds nothing.
                If Not m_DateLookup.ContainsData(newDateObj) Then m_DateLookup.AddData(newDateObj)
            End If
        End Sub

        Public Sub AddNewComputer(computer As String)
            If Enabled Then
                Dim newComputer As New DistinctComputer With {
                    .Computername = computer
                }
                ' An existing equal entry is left alone, so repeated reports of one computer add
                ' it only once.
                If Not m_ComputerLookup.ContainsData(newComputer) Then m_ComputerLookup.AddData(newComputer)
            End If
        End Sub

        Public Sub AddNewUser(user As String)
            If Enabled Then
                Dim newUser As New DistinctUsername With {
                    .Username = user
                }
                If Not m_UserLookup.ContainsData(newUser) Then m_UserLookup.AddData(newUser)
            End If
        End Sub

        Public Sub RebuildAll(fileLocation As String)
            ' Returns at once; the rebuild runs on a thread-pool thread and the caller gets no
            ' task to await, so completion is visible only through Ready.
            Task.Run(Sub()
                         RebuildAllTask(fileLocation)
                     End Sub)
        End Sub

        Private Async Sub RebuildAllTask(fileLocation As String)
            Dim startRebuild As Boolean = False
            ' The check and the set happen under one lock so two concurrent RebuildAll calls
            ' cannot both start; a call that finds a rebuild running is dropped, not queued.
            SyncLock m_rebuildLock
                If Enabled AndAlso Not m_rebuildingCache Then
                    m_rebuildingCache = True
                    startRebuild = True
                End If
            End SyncLock
            If startRebuild Then
                Try
                Log.Info("Started creating the iLog cache.")

                Dim al As New DataAccessLayer.AccessLayer(fileLocation)

                'Building DATES CACHE
                m_builtCache = False
                Dim dates As IEnumerable(Of DistinctDateResult)
                Log.Info("Started creating the Dates iLog cache.")
                ' Dates, computers and users are fetched one after another over the same
                ' AccessLayer, and each fetch is awaited before the next starts.
                dates = Await GetAllDatesAsync(al)
                m_DateLookup.Rebuild(dates)

                'Building COMPUTER CACHE
                Dim computers As IEnumerable(Of DistinctComputer)
                Log.Info("Started creating the Computers iLog cache.")
                computers = Await GetAllComputersAsync(al)
                m_ComputerLookup.Rebuild(computers)

                'Building USERS CACHE
                Dim users As IEnumerable(Of DistinctUsername)
                Log.Info("Started creating the Users iLog cache.")
                users = Await GetAllUsersAsync(al)
                m_UserLookup.Rebuild(users)

                m_builtCache = True
                Log.Info("Finished creating the iLog cache.")
                Catch ex As Exception
                    ' Exceptions are logged and swallowed here because an Async Sub has no task to
                    ' carry them back to a caller.
                    Log.Error("Creating the iLog cache failed.", ex)
                Finally
                    ' Cleared on both success and failure so a later RebuildAll can start again.
                    m_rebuildingCache = False
                End Try
            End If
        End Sub

        Private Async Function GetAllComputersAsync(al As AccessLayer) As Task(Of IEnumerable(Of DistinctComputer))
            ' Start and End span the full Date range so the query is not limited to any period.
            Dim results As IEnumerable(Of Object) = Await WaitForResult(New ComplexQueryOperation("sp_GetAllComputersForAllDates") With {
                .BindingType = GetType(DistinctComputer),
                .Start = Date.MinValue,
                .End = Date.MaxValue
                }, al)

            ' The query is deferred: the cast of each result, Distinct (using the type's own
            ' equality) and the sort by name run only when the returned sequence is enumerated.
            Dim computers = From computer As DistinctComputer In results
            Dim distComputers = computers.Distinct
            Dim orderedComp As IEnumerable(Of DistinctComputer) = From dComp In distComputers Order By dComp.Computername

            Return orderedComp
        End Function

        Private Async Function GetAllUsersAsync(al As AccessLayer) As Task(Of IEnumerable(Of DistinctUsername))
            Dim results As IEnumerable(Of Object) = Await WaitForResult(New ComplexQueryOperation("sp_GetAllUsernamesForAllDates") With {
                .BindingType = GetType(DistinctUsername),
                .Start = Date.MinValue,
                .End = Date.MaxValue
                }, al)

            ' The same deferred cast, de-duplication and sort as for computers, ordered by
            ' Username.
            Dim dates = From dte As DistinctUsername In results
            Dim distDates = dates.Distinct
            Dim orderedDates As IEnumerable(Of DistinctUsername) = From ddates In distDates Order By ddates.Username

            Return orderedDates
        End Function

        Private Async Function GetAllDatesAsync(al As AccessLayer) As Task(Of IEnumerable(Of DistinctDateResult))
            Dim results As IEnumerable(Of Object) = Await WaitForResult(New ComplexQueryOperation("sp_GetAllDistinctDates") With {
                .BindingType = GetType(DistinctDateResult),
                .Start = Date.MinValue,
                .End = Date.MaxValue
                }, al)

            Dim dates = From dte As DistinctDateResult In results
            Dim distDates = dates.Distinct
            ' When DateOfLog holds yyyy-MM-dd text, as AddNewDate stores it, string order is also
            ' chronological order.
            Dim orderedDates As IEnumerable(Of DistinctDateResult) = From ddates In distDates Order By ddates.DateOfLog

            Return orderedDates
        End Function

        Private Async Function WaitForResult(queryOp As ComplexQueryOperation, al As AccessLayer) As Task(Of IEnumerable(Of Object))
            Dim objs As IEnumerable(Of Object) = New List(Of Object)

            ' The semaphore starts at zero with a maximum of one, so WaitAsync waits until the
            ' callback releases it once.
            Using sync = New SemaphoreSlim(0, 1)
                queryOp.QueryCallback = Sub(x)
                                            ' Any result other than Complete or CompleteWithPartialFailure leaves objs
                                            ' as the empty list, so a failed query rebuilds that
                                            ' lookup as empty instead of throwing.
                                            If x.OverallResult = QueryResultState.Complete Or x.OverallResult = QueryResultState.CompleteWithPartialFailure Then
                                                objs = x.Results
                                            End If

                                            sync.Release()
                                        End Sub

                ' The callback is assigned before queueing, so a result that arrives immediately
                ' is still caught.
                al.QueueOperation(queryOp, True)
                Await sync.WaitAsync
            End Using

            ' Holds the callback's results, or the empty list when the query did not complete; the
            ' Using block disposes the semaphore only after the wait returns.
            Return objs
        End Function

    End Module
End Namespace
