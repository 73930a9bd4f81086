' Drives the log viewer's date tree and the tabs of log entries it feeds. tvDates is filled
' lazily: ExpandNode loads the next level only under a date, user or computer node that has no
' children yet, and the ShowAll...UI methods add the returned names under that parent, each
' re-posting itself through modMain.InvokeLabel.BeginInvoke when called off the UI thread. Every
' UI callback ends with HideWaitForm, which clears m_WorkerThread; ExpandNode and ShowResultItem
' poll that field to wait until a load has finished. A logon-time node keeps its raw time in Name,
' and ShowUserSummaryAndLogsUI reads date, user and computer from its three ancestors before
' DisplayEntries queries LogViewerClient and refills the window, application, website, printout,
' deleted-file and capture tabs. ShowResultItem rebuilds the tree, walks it down to a search hit's
' session and selects the matching row through HighlightLogItem.
Imports LogViewerDll
Imports System.Threading
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Charting
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports DevComponents.AdvTree
Imports DevComponents.Editors
Imports DevComponents.DotNetBar.Controls

Partial Public Class FrmLogViewerMain
    Inherits DevComponents.DotNetBar.Office2007Form


#Region "Declarations"

    ''' <summary>
    ''' Each delegate has the same signature as a UI method, so that method can hand itself and its
    ''' arguments to BeginInvoke and run again on the UI thread.
    ''' </summary>
    Private Delegate Sub ShowDateSummaryOfViolationsAndPrintoutsUIDelegate(ByVal p_Date As String, ByVal violations As System.Collections.Generic.List(Of LogViewerDll.Entry_Violation), ByVal printouts As System.Collections.Generic.List(Of LogViewerDll.Entry_PrintedDocument))
    Private Delegate Function GetViolationEntryAsStringDelegate(ByVal p_Violation As LogViewerDll.Entry_Violation) As String
    Private Delegate Sub ShowUserSummaryAndLogsUIDelegate(ByVal p_Node As DevComponents.AdvTree.Node)
    Private Delegate Sub ShowAllUsersForDateUIDelegate(ByVal listUsers As List(Of String), ByVal p_ParentNode As Node)
    Private Delegate Sub ShowAllComputersForUserAndDateUIDelegate(ByVal listPC As List(Of String), ByVal p_ParentNode As Node)
    Private Delegate Sub ShowAllLogonTimesForComputerUserAndDateUIDelegate(ByVal listLogonTime As List(Of String), ByVal p_ParentNode As Node)
    Private Delegate Sub HideWaitFormDelegate()
    ''' <summary>
    ''' Passed as the last argument of every LogViewerClient query in DisplayEntries.
    ''' </summary>
    Private _bShortName As Boolean = True
    Private _iCurrentPageNum As Integer = 0
    Private _iCurrentPrintYPos As Integer = 0
    ''' <summary>
    ''' Print-section switches; each starts out True.
    ''' </summary>
    Private _bPrintApps As Boolean = True
    Private _bPrintDeletedFiles As Boolean = True
    Private _bPrintPrintedDocs As Boolean = True
    Private _bPrintURLs As Boolean = True
    Private _bPrintWindowCaps As Boolean = True
    Private _bPrintViolations As Boolean = True
    Private _bOnlyShowUsersInThisGroup As Boolean = False
    Private _ActiveUsersInCurrentGroup As New List(Of String)
    ''' <summary>
    ''' Set while a report is pending: CloseReportForm acts only when it is True, and HideWaitForm
    ''' resets it together with m_GettingUsersForDate.
    ''' </summary>
    Private m_WaitingForReport As Boolean = False
    Private m_GettingUsersForDate As Boolean = False
#End Region

#Region "UI"
    ''' <summary>
    ''' Fills the captures and printouts tabs for a whole date, not for a single session, so each
    ''' row carries its own user name, and the tab titles say "Todays".
    ''' </summary>
    Private Sub ShowDateSummaryOfViolationsAndPrintoutsUI(ByVal p_Date As String, ByVal violations As System.Collections.Generic.List(Of LogViewerDll.Entry_Violation), ByVal printouts As System.Collections.Generic.List(Of LogViewerDll.Entry_PrintedDocument))
        'Add violations to violation treeview
        'Add print jobs to print job treeview
        If (modMain.InvokeLabel.InvokeRequired) Then
            Dim d As New ShowDateSummaryOfViolationsAndPrintoutsUIDelegate(AddressOf ShowDateSummaryOfViolationsAndPrintoutsUI)
            modMain.InvokeLabel.BeginInvoke(d, New Object() {p_Date, violations, printouts})
        Else
            Dim violationCount As Integer = 0
            tvViolations.BeginUpdate()
            tvViolations.Nodes.Clear()
            ' Each violation's LogonTime must be convertible by CDate, because the row shows only
            ' its time as HH:mm:ss.
            For Each violation As Entry_Violation In violations
                Dim entry() As String
                ' FalsePositive 0 shows "No" and any other value "Yes"; the gray style below uses
                ' the same rule, because a nonzero value converts to True.
                If violation.FalsePositive = 0 Then
                    entry = New String() {violation.Username, _
                    violation.PCName, _
                    CDate(violation.LogonTime).ToString("HH:mm:ss"), _
                    violation.SubType.ToString, _
                    violation.Reason, _
                    "No", _
                    violation.Notes, _
                    violation.ScreenShot}
                Else
                    entry = New String() {violation.Username, _
                    violation.PCName, _
                    CDate(violation.LogonTime).ToString("HH:mm:ss"), _
                    violation.SubType.ToString, _
                    violation.Reason, _
                    "Yes", _
                    violation.Notes, _
                    violation.ScreenShot}
                End If

                Dim nodeViolation As New Node
                nodeViolation.Image = Nothing
                nodeViolation.Text = violation.EntryTime.ToString
                ' The node carries the Entry_Violation object itself in DataKey, not just its
                ' text.
                nodeViolation.DataKey = violation
                For Each column In entry
                    nodeViolation.Cells.Add(New Cell(column))
                Next
                If violation.FalsePositive Then
                    Dim style As New ElementStyle()
                    style.TextColor = Color.Gray
                    nodeViolation.Style = style
                End If

                ' Every node is made visible, so the count ends equal to the number of violations;
                ' three violations give a tab title of "Todays Captures (3)".
                nodeViolation.Visible = True

                If nodeViolation.Visible = True Then
                    violationCount = violationCount + 1
                End If

                tvViolations.Nodes.Add(nodeViolation)
            Next
            ' Rows are ordered by column 0, which holds the entry time text.
            tvViolations.Columns(0).Sort(True)
            tvViolations.EndUpdate()
            tabViolations.Text = myLanguageResources.GetPhrase("Todays Captures") & " (" & violationCount.ToString & ")"
            tvPrintouts.BeginUpdate()
            tvPrintouts.Nodes.Clear()
            ' The user column is shown because a date summary mixes users; DisplayEntries hides it
            ' for a single session and leaves that cell empty.
            tvPrintouts.Columns(1).Visible = True
            Dim printoutCount As Integer = 0
            For Each printout As Entry_PrintedDocument In printouts
                Dim columnItems() As String = New String() {printout.Username, printout.PrinterName, printout.Title, printout.Pages, printout.Copies}
                Dim nodePrintout As New Node
                nodePrintout.Text = printout.EntryTime.ToString
                For Each column In columnItems
                    nodePrintout.Cells.Add(New Cell(column))
                Next
                nodePrintout.Visible = True
                If nodePrintout.Visible = True Then
                    printoutCount = printoutCount + 1
                End If
                tvPrintouts.Nodes.Add(nodePrintout)
            Next
            tvPrintouts.Columns(0).Sort(True)
            tvPrintouts.EndUpdate()
            If tvPrintouts.Nodes.Count > 0 Then
                tvPrintouts.SelectedIndex = 0
            End If
            tabPrintouts.Text = myLanguageResources.GetPhrase("Todays Printed Documents") & " (" & printoutCount.ToString & ")"
            ' Hiding the wait form also clears m_WorkerThread, and that ends the polling loops in
            ' ExpandNode and ShowResultItem.
            HideWaitForm()
        End If
    End Sub

    ''' <summary>
    ''' Joins the violation's fields with ChrW(1) between them, in a fixed order: entry time, the
    ''' literal "5", PC, logon time, subtype, reason, screenshot, recording location, alert
    ''' consoles, email users, false-positive flag, notes and severity. That gives 13 fields and 12
    ''' separators. Username is not included. A field that itself contains ChrW(1) would shift every
    ''' later field when the string is split apart again.
    ''' </summary>
    Private Function GetViolationEntryAsString(ByVal p_Violation As LogViewerDll.Entry_Violation) As String
        Return p_Violation.EntryTime & ChrW(1) & "5" & ChrW(1) & _
        p_Violation.PCName & ChrW(1) & _
        p_Violation.LogonTime & ChrW(1) & _
        p_Violation.SubType & ChrW(1) & _
        p_Violation.Reason & ChrW(1) & _
        p_Violation.ScreenShot & ChrW(1) & _
        p_Violation.RecordingLocation & ChrW(1) & _
        p_Violation.AlertConsoles & ChrW(1) & _
        p_Violation.EmailUsers & ChrW(1) & _
        p_Violation.FalsePositive & ChrW(1) & _
        p_Violation.Notes & ChrW(1) & _
        p_Violation.Severity
    End Function

    ''' <summary>
    ''' Loads every tab for the logon session chosen in tvDates and selects that node; load errors
    ''' are shown in a message box instead of being passed on to the caller.
    ''' </summary>
    Private Sub ShowUserSummaryAndLogsUI(ByVal p_Node As DevComponents.AdvTree.Node)
        'Add violations to violation treeview
        'Add print jobs to print job treeview
        If (modMain.InvokeLabel.InvokeRequired) Then
            Dim d As New ShowUserSummaryAndLogsUIDelegate(AddressOf ShowUserSummaryAndLogsUI)
            modMain.InvokeLabel.BeginInvoke(d, New Object() {p_Node})
        Else
            Try
                ' p_Node must be a logon-time node at level 3 (date, user, computer, logon time).
                ' With a shallower node one of these Parent lookups returns Nothing, and the
                ' exception is caught below.
                Dim strDate As String = p_Node.Parent.Parent.Parent.Text
                Dim strUser As String = p_Node.Parent.Parent.Text
                Dim strPC As String = p_Node.Parent.Text
                ' Name holds the logon time string exactly as the data gave it, while Text holds
                ' only the HH:mm:ss form built for display.
                Dim strLogonTime As String = p_Node.Name

                DisplayEntries(strDate, strUser, strPC, strLogonTime)
                ' Selection is set only after the tabs have loaded; when loading fails, the
                ' previous selection stays.
                tvDates.SelectedNode = p_Node
            Catch ex As Exception
                ' If loading fails, this ends the update of every log tree so none stays frozen,
                ' and reports the error; the wait form is still hidden below.
                tvWindows.EndUpdate()
                tvApplications.EndUpdate()
                tvWebsites.EndUpdate()
                tvPrintouts.EndUpdate()
                tvDeletedFiles.EndUpdate()
                tvViolations.EndUpdate()
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, ex.Message, "Taltetra - " & myLanguageResources.GetPhrase("Taltetra Log Viewer"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            ' Runs whether or not loading succeeded, so the wait form never stays open after a
            ' failure.
            HideWaitForm()
        End If
    End Sub

    ''' <summary>
    ''' Appends user nodes under the given date node and does not clear existing children, so
    ''' ExpandNode calls for it only when the date node has none yet.
    ''' </summary>
    Private Sub ShowAllUsersForDateUI(ByVal listUsers As System.Collections.Generic.List(Of String), ByVal p_ParentNode As Node)
        If (modMain.InvokeLabel.InvokeRequired) Then
            Dim d As New ShowAllUsersForDateUIDelegate(AddressOf ShowAllUsersForDateUI)
            modMain.InvokeLabel.BeginInvoke(d, New Object() {listUsers, p_ParentNode})
        Else
            tvDates.BeginUpdate()
            Dim theParentNode As Node = p_ParentNode
            For Each strUser As String In listUsers
                Dim nodeUser As Node = New Node
                nodeUser.Text = strUser
                nodeUser.Image = Nothing
                ' The expand arrow is shown although the node has no children yet; expanding it is
                ' what triggers loading of its computers.
                nodeUser.ExpandVisibility = eNodeExpandVisibility.Visible
                nodeUser.Visible = True
                theParentNode.Nodes.Add(nodeUser)
            Next
            tvDates.EndUpdate()
            HideWaitForm()
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread and queries LogViewerClient once per tab. Each tab goes through the
    ''' same steps: query, clear, fill, sort by entry time, select the first row and retitle the tab
    ''' with its row count. A query that throws leaves that tab and every later one with their
    ''' previous rows.
    ''' </summary>
    Private Sub DisplayEntries(ByVal strDate As String, ByVal strUserName As String, ByVal strPCName As String, ByVal strLogonTime As String)
        ' The query comes before BeginUpdate, so a failing query leaves this tree out of update
        ' mode; a failure inside a fill loop leaves it in update mode, which the caller's Catch
        ' ends.
        Dim listWindows As List(Of Entry_WindowCaption) = LogViewerClient.GetWindowCaptionEntries(strUserName, strDate, strLogonTime, strPCName, _bShortName)
        tvWindows.BeginUpdate()
        tvWindows.Nodes.Clear()
        For Each window In listWindows
            ' Only records marked "OPEN" become rows, and the tab count is taken from Nodes.Count,
            ' so it counts only those records.
            If window.OpenClosed = "OPEN" Then
                Dim columnItems() As String = New String() {window.WindowName, window.TimeOpen}
                Dim nodeWindow As New Node
                nodeWindow.Text = window.EntryTime.ToString
                For Each column In columnItems
                    nodeWindow.Cells.Add(New Cell(column))
                Next
                tvWindows.Nodes.Add(nodeWindow)
            End If
        Next
        tvWindows.Columns(0).Sort(True)
        tvWindows.EndUpdate()
        If tvWindows.Nodes.Count > 0 Then
            tvWindows.SelectedIndex = 0
        End If
        tabWindows.Text = (myLanguageResources.GetPhrase("Window History") & " (" & tvWindows.Nodes.Count & ")")

        Dim listApps As List(Of Entry_Application) = LogViewerClient.GetApplicationsEntries(strUserName, strDate, strLogonTime, strPCName, _bShortName)
        tvApplications.BeginUpdate()
        tvApplications.Nodes.Clear()
        For Each app In listApps
            If app.OpenClosed = "OPEN" Then
                Dim columnItems() As String = New String() {app.PathToExe, app.TimeOpen}
                Dim nodeApplication As New Node
                nodeApplication.Text = app.EntryTime.ToString
                For Each column In columnItems
                    nodeApplication.Cells.Add(New Cell(column))
                Next
                tvApplications.Nodes.Add(nodeApplication)
            End If
        Next
        tvApplications.Columns(0).Sort(True)
        tvApplications.EndUpdate()
        If tvApplications.Nodes.Count > 0 Then
            tvApplications.SelectedIndex = 0
        End If
        tabApplications.Text = (myLanguageResources.GetPhrase("Applications Used") & " (" & tvApplications.Nodes.Count & ")")

        Dim listWebsites As List(Of Entry_WebsiteURL) = LogViewerClient.GetURLEntries(strUserName, strDate, strLogonTime, strPCName, _bShortName)
        tvWebsites.BeginUpdate()
        tvWebsites.Nodes.Clear()
        For Each website In listWebsites
            Dim columnItems() As String = New String() {website.URL}
            Dim nodeWebsite As New Node
            nodeWebsite.Text = website.EntryTime.ToString
            For Each column In columnItems
                nodeWebsite.Cells.Add(New Cell(column))
            Next
            tvWebsites.Nodes.Add(nodeWebsite)
        Next
        tvWebsites.Columns(0).Sort(True)
        tvWebsites.EndUpdate()
        If tvWebsites.Nodes.Count > 0 Then
            tvWebsites.SelectedIndex = 0
        End If
        tabWebsites.Text = (myLanguageResources.GetPhrase("Websites Visited") & " (" & tvWebsites.Nodes.Count & ")")

        Dim listPrintouts As List(Of Entry_PrintedDocument) = LogViewerClient.GetPrintedDocEntries(strUserName, strDate, strLogonTime, strPCName, _bShortName)
        tvPrintouts.BeginUpdate()
        tvPrintouts.Nodes.Clear()
        ' The user column is hidden here because every row belongs to strUserName.
        tvPrintouts.Columns(1).Visible = False
        For Each printout In listPrintouts
            ' The empty first cell keeps the printer, title, pages and copies cells at the same
            ' positions as in the date summary; HighlightLogItem relies on those positions.
            Dim columnItems() As String = New String() {"", printout.PrinterName, printout.Title, printout.Pages, printout.Copies}
            Dim nodePrintedDoc As New Node
            nodePrintedDoc.Text = printout.EntryTime.ToString
            For Each column In columnItems
                nodePrintedDoc.Cells.Add(New Cell(column))
            Next
            tvPrintouts.Nodes.Add(nodePrintedDoc)
        Next
        tvPrintouts.Columns(0).Sort(True)
        tvPrintouts.EndUpdate()
        If tvPrintouts.Nodes.Count > 0 Then
            tvPrintouts.SelectedIndex = 0
        End If
        tabPrintouts.Text = (myLanguageResources.GetPhrase("Printed Documents") & " (" & tvPrintouts.Nodes.Count & ")")

        Dim listDeletedFiles As List(Of Entry_DeletedFile) = LogViewerClient.GetDeletedFileEntries(strUserName, strDate, strLogonTime, strPCName, _bShortName)
        tvDeletedFiles.BeginUpdate()
        tvDeletedFiles.Nodes.Clear()
        For Each file In listDeletedFiles
            Dim columnItems() As String = New String() {file.FileName}
            Dim nodeDeletedFile As New Node
            nodeDeletedFile.Text = file.EntryTime.ToString
            For Each column In columnItems
                nodeDeletedFile.Cells.Add(New Cell(column))
            Next
            tvDeletedFiles.Nodes.Add(nodeDeletedFile)
        Next
        tvDeletedFiles.Columns(0).Sort(True)
        tvDeletedFiles.EndUpdate()
        If tvDeletedFiles.Nodes.Count > 0 Then
            tvDeletedFiles.SelectedIndex = 0
        End If
        tabDeletedFiles.Text = (myLanguageResources.GetPhrase("Deleted Files") & " (" & tvDeletedFiles.Nodes.Count & ")")

        Dim listViolations As List(Of Entry_Violation) = LogViewerClient.GetViolationEntries(strUserName, strDate, strLogonTime, strPCName, _bShortName)
        Dim violationscount As Integer = 0
        tvViolations.BeginUpdate()
        tvViolations.Nodes.Clear()
        For Each violation As Entry_Violation In listViolations
            Dim entry() As String
            If violation.FalsePositive = 0 Then
                ' The user cell takes the session's strUserName rather than the user name stored
                ' in the violation.
                entry = New String() {strUserName, _
                violation.PCName, _
                CDate(violation.LogonTime).ToString("HH:mm:ss"), _
                violation.SubType.ToString, _
                violation.Reason, _
                "No", _
                violation.Notes, _
                violation.ScreenShot}
            Else
                entry = New String() {strUserName, _
                violation.PCName, _
                CDate(violation.LogonTime).ToString("HH:mm:ss"), _
                violation.SubType.ToString, _
                violation.Reason, _
                "Yes", _
                violation.Notes, _
                violation.ScreenShot}
            End If

            Dim nodeViolation As New Node
            nodeViolation.Image = Nothing
            nodeViolation.Text = violation.EntryTime.ToString
            nodeViolation.DataKey = violation

            For Each column In entry
                nodeViolation.Cells.Add(New Cell(column))
            Next
            If violation.FalsePositive Then
                Dim style As New ElementStyle()
                style.TextColor = Color.Gray
                nodeViolation.Style = style
            End If
            tvViolations.Nodes.Add(nodeViolation)
            violationscount = violationscount + 1
        Next
        tvViolations.Columns(0).Sort(True)
        tvViolations.EndUpdate()

        If tvViolations.Nodes.Count > 0 Then
            tvViolations.SelectedIndex = 0
        End If
        ' The title says "Captures", not "Todays Captures", which tells a session view apart from
        ' the date summary.
        tabViolations.Text = (myLanguageResources.GetPhrase("Captures") & " (" & tvViolations.Nodes.Count & ")")
    End Sub

    ''' <summary>
    ''' Appends computer nodes under a user node, with an expand arrow so their logon times load
    ''' when each one is opened.
    ''' </summary>
    Private Sub ShowAllComputersForUserAndDateUI(ByVal listPC As System.Collections.Generic.List(Of String), ByVal p_ParentNode As Node)
        If (modMain.InvokeLabel.InvokeRequired) Then
            Dim d As New ShowAllComputersForUserAndDateUIDelegate(AddressOf ShowAllComputersForUserAndDateUI)
            modMain.InvokeLabel.BeginInvoke(d, New Object() {listPC, p_ParentNode})
        Else
            tvDates.BeginUpdate()
            For Each strComputer As String In listPC
                Dim nodeComputer As Node = New Node
                nodeComputer.Text = strComputer
                nodeComputer.ExpandVisibility = eNodeExpandVisibility.Visible
                p_ParentNode.Nodes.Add(nodeComputer)
            Next
            tvDates.EndUpdate()
            HideWaitForm()
        End If
    End Sub

    ''' <summary>
    ''' Appends logon-time nodes, the deepest level of tvDates, under a computer node.
    ''' </summary>
    Private Sub ShowAllLogonTimesForComputerUserAndDateUI(ByVal listLogonTime As System.Collections.Generic.List(Of String), ByVal p_ParentNode As Node)
        If (modMain.InvokeLabel.InvokeRequired) Then
            Dim d As New ShowAllLogonTimesForComputerUserAndDateUIDelegate(AddressOf ShowAllLogonTimesForComputerUserAndDateUI)
            modMain.InvokeLabel.BeginInvoke(d, New Object() {listLogonTime, p_ParentNode})
        Else
            tvDates.BeginUpdate()
            For Each strLogonTime As String In listLogonTime
                Dim nodeLogonTime As Node = New Node
                ' Date.Parse throws on a string it cannot read, which ends the loop. A time of
                ' 2:05:09 PM is shown as "14:05:09", and ShowResultItem matches against this text.
                nodeLogonTime.Text = Date.Parse(strLogonTime).ToString("HH:mm:ss")
                nodeLogonTime.Name = strLogonTime
                nodeLogonTime.Image = Nothing
                ' There is no expand arrow, because ExpandNode loads nothing below level 2.
                nodeLogonTime.ExpandVisibility = eNodeExpandVisibility.Hidden
                p_ParentNode.Nodes.Add(nodeLogonTime)
            Next
            tvDates.EndUpdate()
            HideWaitForm()
        End If
    End Sub

    ''' <summary>
    ''' Opens the wait form before a new operation and returns False when the caller must not start
    ''' one.
    ''' </summary>
    Public Function ShowWaitForm(ByVal p_OwnerForm As Form) As Boolean
        Thread.Sleep(100)
        ' When an operation is still running, the user chooses: Yes lets the old worker go and
        ' continues, No leaves it running and returns False.
        If Not m_WorkerThread Is Nothing Then
            If DevComponents.DotNetBar.MessageBoxEx.Show(p_OwnerForm, myLanguageResources.GetPhrase("Taltetra log viewer is already busy performing an operation") & ControlChars.NewLine & ControlChars.NewLine & myLanguageResources.GetPhrase("Would you like to abort this operation?"), "Taltetra - " & myLanguageResources.GetPhrase("Taltetra Log Viewer"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.Yes Then
                WorkerThread = Nothing
            Else
                Return False
            End If
        End If

        ' A failure to show the form is ignored; Refresh still runs and the method still returns
        ' True.
        Try
            frmLogViewerPleasewait.Show(p_OwnerForm)
        Catch ex As Exception
            'Do nothing
        End Try

        frmLogViewerPleasewait.Refresh()
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Rebuilds the date tree and opens the session of a search hit, waiting at each level for its
    ''' children to load, then highlights the hit in its tab.
    ''' </summary>
    Public Sub ShowResultItem(ByVal searchOption As Enums.SearchOption, ByVal strDate As String, ByVal strUser As String, ByVal strPCName As String, ByVal strLogonTime As String, ByVal strEntryTime As String, ByVal strCaption As String)
        Dim nodeToSelect As New DevComponents.AdvTree.Node

        tvDates.Nodes.Clear()
        GetLogDatesAndFillTreeview(True, True)

        ' A String compared with Nothing is treated as "", so both Nothing and an empty date skip
        ' the whole walk.
        If strDate <> Nothing Then
            For Each nodeDate As DevComponents.AdvTree.Node In tvDates.Nodes
                If nodeDate.Text = strDate Then
                    ' Passing True makes ExpandNode wait until the children exist, so the loop
                    ' below can scan them.
                    ExpandNode(nodeDate, True)
                    For Each nodeUser As DevComponents.AdvTree.Node In nodeDate.Nodes
                        If nodeUser.Text = strUser Then
                            ExpandNode(nodeUser, True)
                            For Each nodePC As DevComponents.AdvTree.Node In nodeUser.Nodes
                                If nodePC.Text = strPCName Then
                                    ExpandNode(nodePC, True)
                                    For Each nodeTime As DevComponents.AdvTree.Node In nodePC.Nodes
                                        ' strLogonTime must be in the HH:mm:ss form of the node
                                        ' text, not the raw form kept in Name.
                                        If nodeTime.Text = strLogonTime Then
                                            nodeToSelect = nodeTime
                                            ' Exit For leaves only the innermost loop, so the
                                            ' outer loops keep scanning the remaining nodes.
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            ' The placeholder node made at the start has empty text, so "" here means no session
            ' was found.
            If nodeToSelect.Text <> "" Then
                tvDates.Focus()
                DatesNodeClick(nodeToSelect)
                ' The session's entries reach the tabs through the worker, so they are waited for before
                ' the item is looked up in them.
                Dim startTick As Integer = Environment.TickCount
                ' Waits at most about 30 seconds, pumping messages every 200 ms, then highlights
                ' whatever the tabs hold by then.
                While m_WorkerThread IsNot Nothing
                    Application.DoEvents()
                    Thread.Sleep(200)
                    If Environment.TickCount > startTick + 30000 Then Exit While
                End While
                HighlightLogItem(searchOption, strEntryTime, strCaption, strPCName)
                tvDates.SelectedNode = nodeToSelect
                Me.Show()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switches to the tab for the search type and selects the first row whose text matches the
    ''' caption. Violations map to no tree, so for them nothing is selected.
    ''' </summary>
    Private Sub HighlightLogItem(ByVal pSearchType As LogViewerDll.Enums.SearchOption, ByVal pEntryTime As String, ByVal pCaption As String, ByVal pPCName As String)
        Dim treeview As DevComponents.AdvTree.AdvTree = Nothing

        Select Case pSearchType
            Case LogViewerDll.Enums.SearchOption.Applications
                treeview = tvApplications
                tabs.SelectedTab = tabApplications
            Case LogViewerDll.Enums.SearchOption.DeletedFiles
                treeview = tvDeletedFiles
                tabs.SelectedTab = tabDeletedFiles
            Case LogViewerDll.Enums.SearchOption.PrintedDocuments
                treeview = tvPrintouts
                tabs.SelectedTab = tabPrintouts
            Case LogViewerDll.Enums.SearchOption.Websites
                treeview = tvWebsites
                tabs.SelectedTab = tabWebsites
            Case LogViewerDll.Enums.SearchOption.WindowCaptions
                treeview = tvWindows
                tabs.SelectedTab = tabWindows
            Case LogViewerDll.Enums.SearchOption.Violations
        End Select

        If treeview IsNot Nothing Then
            ' Cell 0 is the node's own entry-time text, so cell 1 is the first added cell: window
            ' name, exe path, URL or file name.
            Dim captionNumber As Integer = 1
            For Each NodeItem As DevComponents.AdvTree.Node In treeview.Nodes
                ' For printouts the match uses cell 3; every other tab matches on cell 1.
                If pSearchType = LogViewerDll.Enums.SearchOption.PrintedDocuments Then
                    captionNumber = 3
                End If
                ' A printout's found item reads "<title> to <printer> from <computer>".
                Dim strItem As String = NodeItem.Cells(captionNumber).Text
                ' For a printout the cells are user (empty), printer and title at 1, 2 and 3, so
                ' the text built is title, " to ", printer, " from ", pPCName.
                If captionNumber = 3 Then strItem = strItem & " to " & NodeItem.Cells(2).Text & " from " & pPCName
                ' Matching is on exact text, and only the first matching node is selected.
                If strItem = pCaption Then
                    treeview.Focus()
                    ' Pumping messages around the selection lets the focus change and the
                    ' selection be processed before the method returns.
                    Application.DoEvents()
                    treeview.SelectedNode = NodeItem
                    Application.DoEvents()
                    Exit For
                End If
            Next
        End If
    End Sub

#Region "Report generation"


    ''' <summary>
    ''' Asks LogViewerClient to cancel the report.
    ''' </summary>
    Private Sub CancelReport()
        LogViewerClient.CancelReport(0)
    End Sub

    ''' <summary>
    ''' Ends the current operation: the worker is let go (not aborted) and the wait form hidden.
    ''' </summary>
    Public Sub HideWaitForm()
        ' Called from worker threads as well, so it re-posts itself and returns; the reset below
        ' always happens on the UI thread.
        If InvokeLabel.InvokeRequired Then
            InvokeLabel.BeginInvoke(New HideWaitFormDelegate(AddressOf HideWaitForm))
            Return
        End If
        m_WorkerThread = Nothing
        m_GettingUsersForDate = False
        m_WaitingForReport = False
        frmLogViewerPleasewait.Hide()
    End Sub

    ''' <summary>
    ''' The report form closed: a report still running is cancelled.
    ''' </summary>
    Public Sub CloseReportForm()
        ' Does nothing unless a report is pending, so closing the form after a report has finished
        ' leaves any other operation running.
        If m_WaitingForReport Then
            WorkerThread = Nothing
            HideWaitForm()
        End If
    End Sub

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub FrmLogViewerMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Stops the worker (cancelling a running report) and closes the search, report and wait forms.
        WorkerThread = Nothing
        ' ToArray takes a snapshot first, because closing a form removes it from
        ' Application.OpenForms during the loop.
        For Each openForm As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If TypeOf openForm Is frmLogViewerSearchForm OrElse TypeOf openForm Is FrmLogViewerReportForm OrElse TypeOf openForm Is frmLogViewerPleasewait Then
                openForm.Close()
            End If
        Next
    End Sub

    Private Sub FrmLogViewerMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Restarting the timer on each Resize event postpones its tick until resizing pauses, so
        ' the treeviews are resized once rather than on every step.
        tmrResizeTreeviews.Stop()
        tmrResizeTreeviews.Start()
    End Sub

    Private Sub FrmLogViewerMain_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' The date tree is filled only once the form is visible, and the timer then sizes the
        ' treeviews the first time.
        GetLogDatesAndFillTreeview(False, False)
        tmrResizeTreeviews.Start()
    End Sub

    Private Sub tvDates_AfterExpand(ByVal sender As Object, ByVal e As DevComponents.AdvTree.AdvTreeNodeEventArgs) Handles tvDates.AfterExpand
        ' A user-driven expand does not wait; the children appear when the load's UI callback
        ' runs.
        ExpandNode(e.Node, False)
    End Sub

    ''' <summary>
    ''' Loads the next level below theNode only when it has no children yet, so a node that is
    ''' expanded again does not get duplicate children. Levels 0, 1 and 2 (date, user, computer)
    ''' load users, computers and logon times; a level-3 node loads nothing.
    ''' </summary>
    Private Sub ExpandNode(ByVal theNode As DevComponents.AdvTree.Node, ByVal pWaitForWorkerThreadToFinish As Boolean)
        If theNode.Nodes.Count <= 0 Then
            If theNode.Level = 0 Then
                ShowAllUsersForDate(theNode)
            ElseIf theNode.Level = 1 Then
                ShowAllComputersForUserAndDate(theNode)
            ElseIf theNode.Level = 2 Then
                ShowAllLogonTimesForComputerUserAndDate(theNode)
            End If
            ' With waiting requested, messages keep being pumped every 200 ms until HideWaitForm
            ' clears m_WorkerThread or about 30 seconds pass; the caller cannot tell which of the
            ' two ended the wait.
            If pWaitForWorkerThreadToFinish Then
                Dim startTick As Integer = Environment.TickCount
                While m_WorkerThread IsNot Nothing
                    Application.DoEvents()
                    Thread.Sleep(200)
                    If Environment.TickCount > startTick + 30000 Then
                        Exit While
                    End If
                End While
            End If
        End If
    End Sub

    Private Sub tvDates_NodeClick(ByVal sender As Object, ByVal e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles tvDates.NodeClick
        DatesNodeClick(e.Node)
    End Sub

End Class
