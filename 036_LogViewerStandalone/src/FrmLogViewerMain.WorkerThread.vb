' Runs the log viewer's slow data fetches on a background thread and hands the results back to the
' form. Each starter method shows the wait form, stores a new background thread in m_WorkerThread
' and starts PerformOperationThread with an object array. The array's first element is an
' EnumOperation and the rest are that operation's arguments. PerformOperationThread dispatches on
' that value, calls LogViewerClient and passes the result to a UI method or to the calling form.
' Setting the WorkerThread property to Nothing is the stop path: it cancels a pending report,
' aborts a live thread and clears both busy flags.
Imports LogViewerDll
Imports System.Drawing.Printing
Imports System.IO
Imports System.Threading
Imports LanguageResources
Imports DevComponents.AdvTree

Partial Public Class FrmLogViewerMain
    Inherits DevComponents.DotNetBar.Office2007Form

#Region " Variables/Properties "

    ''' <summary>
    ''' Read by the WorkerThread setter to decide whether CancelReport must run before the thread is
    ''' aborted.
    ''' </summary>
    Public Property WaitingForReport() As Boolean
        Get
            Return m_WaitingForReport
        End Get
        Set(ByVal value As Boolean)
            m_WaitingForReport = value
        End Set
    End Property

    ''' <summary>
    ''' Set to True by ShowAllUsersForDate; while it is True, ShowViolationSummary returns without
    ''' starting work. In this code it is cleared only when WorkerThread is set to Nothing.
    ''' </summary>
    Public Property GettingUsersForDate() As Boolean
        Get
            Return m_GettingUsersForDate
        End Get
        Set(ByVal value As Boolean)
            m_GettingUsersForDate = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a thread only stores it. Assigning Nothing while a thread is held stops it and
    ''' resets state.
    ''' </summary>
    Public Property WorkerThread() As Thread
        Get
            Return m_WorkerThread
        End Get
        Set(ByVal value As Thread)
            ' Assigning Nothing when no thread is held falls to the Else branch and simply stores
            ' Nothing again.
            If value Is Nothing AndAlso Not m_WorkerThread Is Nothing Then
                If m_WorkerThread.IsAlive Then
                    ' The report flag is cleared before CancelReport is called, so the flag is
                    ' already False when the cancel runs.
                    If m_WaitingForReport Then
                        m_WaitingForReport = False
                        CancelReport()
                    End If
                    ' Any exception from Abort is swallowed. The worker's own ThreadAbortException
                    ' handler keeps the abort from being logged as a failed operation.
                    Try
                        m_WorkerThread.Abort()
                    Catch ex As Exception
                    End Try
                End If

                ' Both flags are reset even when the thread had already finished on its own.
                m_GettingUsersForDate = False
                m_WaitingForReport = False
                m_WorkerThread = Nothing
            Else
                m_WorkerThread = value
            End If
        End Set
    End Property

#End Region 'Variables/properties

#Region " Functions "
#Region "Used to fill tree and call datagrid functions with correct parameters"

#Region " Used by various right click context menu management. Creates worker thread for each function "

    ''' <summary>
    ''' If ShowWaitForm returns False, nothing starts and the users-for-date flag stays unset.
    ''' </summary>
    Private Sub ShowAllUsersForDate(ByVal pNode As Node)

        If ShowWaitForm(Me) = False Then Return
        m_GettingUsersForDate = True

        Try
            LogError("Starting thread in client application: ShowAllUsersForDate, address of: PerformOperationThread")
        Catch
        End Try

        ' m_WorkerThread is overwritten directly, not through the property, so a previous thread
        ' still running is not aborted here.
        m_WorkerThread = New Thread(AddressOf PerformOperationThread)
        m_WorkerThread.IsBackground = True
        m_WorkerThread.Start(New Object() {EnumOperation.ShowAllUsersForDate, pNode})
    End Sub

    Private Sub ShowAllComputersForUserAndDate(ByVal pNode As Node)

        If ShowWaitForm(Me) = False Then Return

        Try
            LogError("Starting thread in client application: ShowAllComputersForUserAndDate, address of: PerformOperationThread")
        Catch
        End Try

        m_WorkerThread = New Thread(AddressOf PerformOperationThread)
        m_WorkerThread.IsBackground = True
        m_WorkerThread.Start(New Object() {EnumOperation.ShowAllComputersForUserAndDate, pNode})
    End Sub

    Private Sub ShowAllLogonTimesForComputerUserAndDate(ByVal pNode As Node)

        If ShowWaitForm(Me) = False Then Return

        Try
            LogError("Starting thread in client application: ShowAllLogonTimesForComputerUserAndDate, address of: PerformOperationThread")
        Catch
        End Try

        m_WorkerThread = New Thread(AddressOf PerformOperationThread)
        m_WorkerThread.IsBackground = True
        m_WorkerThread.Start(New Object() {EnumOperation.ShowAllLogonTimesForComputerUserAndDate, pNode})
    End Sub

    ''' <summary>
    ''' p_UseCache is passed to LogViewerClient.GetDates on the worker thread.
    ''' pWaitForWorkerThreadToFinish makes the caller block until the thread reference is cleared or
    ''' a timeout passes.
    ''' </summary>
    Private Sub GetLogDatesAndFillTreeview(ByVal p_UseCache As Boolean, ByVal pWaitForWorkerThreadToFinish As Boolean)

        If ShowWaitForm(Me) Then
            ' Client data is cleared only when a new fetch actually starts.
            LogViewerClient.ClearAll()
            Try
                LogError("Starting thread in client application: GetLogDatesAndFillTreeview, address of: PerformOperationThread")
            Catch
            End Try

            m_WorkerThread = New Thread(AddressOf PerformOperationThread)
            m_WorkerThread.IsBackground = True
            m_WorkerThread.Start(New Object() {EnumOperation.GetLogDates, p_UseCache})
        End If


        ' The wait also runs when ShowWaitForm returned False, and then waits on whatever thread
        ' was already stored.
        If pWaitForWorkerThreadToFinish Then
            Dim lStartTime As Integer = Environment.TickCount
            Do Until m_WorkerThread Is Nothing
                ' DoEvents pumps messages so UpdateLogDatesUI, posted with BeginInvoke, can run
                ' while the caller waits.
                Application.DoEvents()
                Thread.Sleep(200)
                ' Gives up after 30 seconds. For example, starting at tick 1000, the loop exits
                ' once TickCount exceeds 31000, after roughly 150 sleeps of 200 ms.
                If Environment.TickCount > lStartTime + 30000 Then Exit Do
            Loop
        End If
    End Sub

#End Region 'Used by various right click context menu management. Creates worker thread for each function.

#Region " Used by LogFilesTreeview-code to call datagrid-functions (not created with new thread) "

    ''' <summary>
    ''' Index 1 of the array is False and is not read by the ShowViolationSummary case; the date
    ''' travels at index 2.
    ''' </summary>
    Private Sub ShowViolationSummary(ByVal p_Date As String)

        If m_GettingUsersForDate Then Return
        If ShowWaitForm(Me) = False Then Return
        Try
            LogError("Starting thread in client application: ShowDateSummary, address of: PerformOperationThread")
        Catch
        End Try

        m_WorkerThread = New Thread(AddressOf PerformOperationThread)
        m_WorkerThread.IsBackground = True
        ' Both violations and printouts for the date are fetched before the summary is shown.
        m_WorkerThread.Start(New Object() {EnumOperation.ShowViolationSummary, False, p_Date})

    End Sub

    Private Sub ShowUserSummaryAndLogs(ByVal p_Node As Node)

        If ShowWaitForm(Me) = False Then Return


        m_WorkerThread = New Thread(AddressOf PerformOperationThread)
        m_WorkerThread.IsBackground = True
        m_WorkerThread.Start(New Object() {EnumOperation.ShowUserSummaryAndLogs, p_Node})
    End Sub

#End Region 'used by LogFilesTreeview-code to call datagrid-functions 

#End Region 'Used to fill tree and call datagrid functions with correct parameters

#Region "SheduleThread"

    ''' <summary>
    ''' Runs on the worker thread. p_ThreadParams is an Object array indexed late-bound, and each
    ''' Case reads only the indexes its starter filled.
    ''' </summary>
    Public Sub PerformOperationThread(ByVal p_ThreadParams As Object)

        Try
        Select Case CType(p_ThreadParams(0), EnumOperation)
            ' Index 1 holds the use-cache Boolean from GetLogDatesAndFillTreeview.
            Case EnumOperation.GetLogDates
                '1: Retrieve log dates from server
                UpdateLogDatesUI(LogViewerClient.GetDates(p_ThreadParams(1)))
            Case EnumOperation.ShowViolationSummary

                Dim lViolations As List(Of Entry_Violation)
                Dim lPrintedDocuments As List(Of Entry_PrintedDocument)

                lViolations = LogViewerClient.GetViolationsForDate(p_ThreadParams(2).ToString)
                lPrintedDocuments = LogViewerClient.GetPrintoutsForDate(p_ThreadParams(2).ToString)
                ShowDateSummaryOfViolationsAndPrintoutsUI(p_ThreadParams(2).ToString(), lViolations, lPrintedDocuments)
            Case EnumOperation.ShowAllUsersForDate
                Dim lNode As Node
                ' Here the node is a date node, so its text is the date that GetUsers receives.
                lNode = p_ThreadParams(1)
                ShowAllUsersForDateUI(LogViewerClient.GetUsers(lNode.Text, True), lNode)
            Case EnumOperation.ShowAllComputersForUserAndDate
                Dim lNode As Node
                Dim lUser As String
                Dim lDate As String

                lNode = p_ThreadParams(1)
                lUser = lNode.Text
                ' The tree is read as date, then user, then computer, then logon, so each level's
                ' text comes from walking up Parent.
                lDate = lNode.Parent.Text
                ShowAllComputersForUserAndDateUI(LogViewerClient.GetPCsUsedSpecificDateUser(lDate, lUser), lNode)
            Case EnumOperation.ShowAllLogonTimesForComputerUserAndDate
                Dim lNode As Node
                Dim lComputer As String
                Dim lUser As String
                Dim lDate As String

                lNode = p_ThreadParams(1)
                lComputer = lNode.Text
                lUser = lNode.Parent.Text
                lDate = lNode.Parent.Parent.Text
                ShowAllLogonTimesForComputerUserAndDateUI(LogViewerClient.GetLogonTimes(lComputer, lUser, lDate), lNode)
            Case EnumOperation.ShowUserSummaryAndLogs
                Dim lNode As Node = Nothing
                Dim lDate As String = ""
                Dim lUser As String = ""
                Dim lComputer As String = ""
                Dim lLogon As String = ""

                lNode = p_ThreadParams(1)
                ' A logon node sits three levels below its date node; the logon's key is taken
                ' from Name rather than Text.
                lDate = lNode.Parent.Parent.Parent.Text
                lUser = lNode.Parent.Parent.Text
                lComputer = lNode.Parent.Text
                lLogon = lNode.Name

                '1: Populate
                LogViewerClient.PopulateLogWithAllEntries(lUser, lDate)

                '2: Display summary and reports
                ShowUserSummaryAndLogsUI(lNode)

            Case EnumOperation.DoSearch
                ' Search requests come from the search form, which passes itself at index 1 and
                ' its criteria at indexes 2 to 8.
                Dim lParent As frmLogViewerSearchForm = p_ThreadParams(1)
                Dim lSearchString As String = p_ThreadParams(2)
                Dim lSearchOption As Enums.SearchOption = p_ThreadParams(3)
                Dim lUser As String = p_ThreadParams(4)
                Dim lComputer As String = p_ThreadParams(5)
                Dim lLogon As String = p_ThreadParams(6)
                Dim lInLogDate As String = p_ThreadParams(7)
                Dim lSearchType As Enums.SearchType = p_ThreadParams(8)
                Dim lResults As List(Of Entry_SearchResult) = LogViewerClient.Search(lSearchString, lSearchOption, lUser, lComputer, lLogon, lInLogDate, lSearchType)
                ' The search form's own method receives the results and handles showing them.
                lParent.AppendSearchResultsToUI(lResults)

            Case EnumOperation.DoReport
                ' Report requests follow the same pattern, with the report form at index 1 and
                ' arguments at indexes 2 to 11.
                Dim lParent As FrmLogViewerReportForm = p_ThreadParams(1)
                Dim lReportType As Integer = p_ThreadParams(2)
                Dim lSearchOption As Enums.SearchOption = p_ThreadParams(3)
                Dim lUser As String = p_ThreadParams(4)
                Dim lComputer As String = p_ThreadParams(5)
                Dim lLogon As String = p_ThreadParams(6)
                Dim lInLogDate As String = p_ThreadParams(7)
                Dim lSortBy1 As String = p_ThreadParams(8)
                Dim lsortBy2 As String = p_ThreadParams(9)
                Dim lgroupblock As Boolean = p_ThreadParams(10)
                Dim lgroupsites As Boolean = p_ThreadParams(11)
                Dim lResult As List(Of ReportResult) = LogViewerClient.Report(lReportType, lSearchOption, lUser, lComputer, lLogon, lInLogDate, lSortBy1, lsortBy2, lgroupblock, lgroupsites)
                lParent.AppendReportResultsToUI(lResult)
        End Select
        Catch ex As ThreadAbortException
            ' Re-raised by the runtime at the end of this block.
        Catch ex As Exception
            ' On any other failure the error is logged and the wait form hidden. Each step is
            ' wrapped separately, so a logging failure cannot leave the wait form open.
            Try
                LogError("Operation failed in client application: PerformOperationThread, " & ex.Message)
            Catch
            End Try
            Try
                HideWaitForm()
            Catch
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Called from the worker thread and re-entered on the UI thread.
    ''' </summary>
    Private Sub UpdateLogDatesUI(ByVal lstLogDates As List(Of String))

        ' InvokeLabel serves as the marshalling target. BeginInvoke returns at once, so the worker
        ' finishes without waiting for the tree to fill.
        If InvokeLabel.InvokeRequired Then
            InvokeLabel.BeginInvoke(New UpdateLogDateUIDelegate(AddressOf UpdateLogDatesUI), lstLogDates)
            Return
        End If

        '===>Fill dates tree

        tvDates.BeginUpdate()
        ' Existing date nodes are discarded and the tree is rebuilt from the list.
        tvDates.Nodes.Clear()

        '1. Goes through the list of log dates to create that many dates-nodes.
        For Each lLogDate As String In lstLogDates

            Dim lDateNode As Node = New Node
            lDateNode.Text = lLogDate
            lDateNode.Name = lLogDate
            ' Shows the expand marker even though no child nodes are added here.
            lDateNode.ExpandVisibility = eNodeExpandVisibility.Visible

            'Add  node to treeview
            tvDates.Nodes.Add(lDateNode)

        Next

        tvDates.EndUpdate()
        ' The wait form is hidden only after the tree is filled.
        HideWaitForm()

        ' When at least one date exists, the first date is selected and passed to DatesNodeClick;
        ' an empty list leaves the tree empty with nothing selected.
        If tvDates.Nodes.Count > 0 Then
            tvDates.SelectedIndex = 0
            DatesNodeClick(tvDates.SelectedNode)
        End If

    End Sub

#End Region

#End Region

End Class
