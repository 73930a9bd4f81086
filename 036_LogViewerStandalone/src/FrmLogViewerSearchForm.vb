' Runs log searches from a form and lists the hits in a results tree. The Search button validates
' the criteria, splits the text into terms and sends each term through DoSearch, which starts a
' background worker on the main viewer form and passes this form along. Results come back through
' AppendSearchResultsToUI, which moves itself onto the UI thread before adding rows and closing
' the wait form. The search type recorded at Search time is reused when a result is
' double-clicked. The rows can also be written to a CSV file.
Imports System.Threading
Imports System.Text
Imports DevComponents.DotNetBar

Public Class frmLogViewerSearchForm

    ''' <summary>
    ''' Lets AppendSearchResultsToUI hand itself to BeginInvoke when a worker thread calls it.
    ''' </summary>
    Private Delegate Sub AppendSearchResultsToUIDelegate(ByVal listResults As List(Of LogViewerDll.Entry_SearchResult))
    ''' <summary>
    ''' Dates from LogViewerClient.GetDates, loaded once in the constructor and used only to fill
    ''' the three date combo boxes.
    ''' </summary>
    Private _strDates As List(Of String)
    Private _OnCloseDelegate As OnCloseDelegate
    ''' <summary>
    ''' Set on each Search click and read when a result is double-clicked, so a double-click always
    ''' uses the category of the latest search, not of the search that produced that row.
    ''' </summary>
    Private _CurrentSearchType As LogViewerDll.Enums.SearchOption

    Public Delegate Sub OnCloseDelegate()
    Public Sub SetOnCloseDelegate(ByVal del As OnCloseDelegate)
        _OnCloseDelegate = del
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _strDates = LogViewerClient.GetDates(True)
        ' The date combo boxes must be filled before the SelectedIndex settings below, which check
        ' their item counts.
        PopulateDateComboBoxes()
        Me.chkOneDate.Checked = True
        Me.chkContains.Checked = True
        Me.txtStartTime.Text = "00:00"
        Me.txtEndTime.Text = "00:00"

        ' The defaults here mean a search with no other input uses window captions, one date,
        ' partial matching and the whole day.
        Me.ComboBox_searchIn.SelectedIndex = 0

        ' Index 0 of ComboBox_dates is the "All Dates" entry, so index 1 is the first real date
        ' and is preferred; with only the "All Dates" entry, that entry is selected.
        If Me.ComboBox_dates.Items.Count > 1 Then
            Me.ComboBox_dates.SelectedIndex = 1
        ElseIf Me.ComboBox_dates.Items.Count = 1 Then
            Me.ComboBox_dates.SelectedIndex = 0
        End If

        If Me.ComboBox_dateFrom.Items.Count > 0 Then
            Me.ComboBox_dateFrom.SelectedIndex = 0
        End If

        If Me.ComboBox_dateTo.Items.Count > 0 Then
            Me.ComboBox_dateTo.SelectedIndex = 0
        End If

        AddHandler Me.FormClosed, AddressOf frmLogViewerSearchForm_FormClosed
    End Sub

    ''' <summary>
    ''' Only the single-date list gets the "All Dates" entry at the front, so the same date sits one
    ''' index higher there than in the From and To lists.
    ''' </summary>
    Private Sub PopulateDateComboBoxes()
        Me.ComboBox_dates.Items.Clear()
        Me.ComboBox_dateFrom.Items.Clear()
        Me.ComboBox_dateTo.Items.Clear()
        Me.ComboBox_dates.Items.Add(myLanguageResources.GetPhrase("All Dates"))
        For Each item As String In _strDates
            Me.ComboBox_dates.Items.Add(item)
            Me.ComboBox_dateFrom.Items.Add(item)
            Me.ComboBox_dateTo.Items.Add(item)
        Next
        Me.ComboBox_dates.SelectedIndex = 0
        Me.ComboBox_dateFrom.SelectedIndex = 0
        Me.ComboBox_dateTo.SelectedIndex = 0
    End Sub


    Private Sub Button_search_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button_search.Click
        ' The length is checked on the whole text before it is split into terms.
        If Me.txtSearchFor.Text.Length < 3 Then
            MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("Please complete the 'Search For'. It must have at least three letters"), "Taltetra - " & myLanguageResources.GetPhrase("Search"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' "|" separates several terms, and each term runs as its own search. Empty pieces and
        ' pieces of only spaces are dropped.
        Dim searchData As String() = Me.txtSearchFor.Text.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
        Dim searchTerms As New List(Of String)
        For Each si As String In searchData
            If si.Trim.Length > 0 Then searchTerms.Add(si.Trim)
        Next

        ' ApplicationsRun is the fallback for any index outside 0 to 6, including -1 when nothing
        ' is selected. The index order must match the item order that the Load handler translates.
        Dim searchIn As LogViewerDll.Enums.SearchOption = LogViewerDll.Enums.SearchOption.ApplicationsRun
        If Me.ComboBox_searchIn.SelectedIndex = 0 Then searchIn = LogViewerDll.Enums.SearchOption.Caption
        If Me.ComboBox_searchIn.SelectedIndex = 1 Then searchIn = LogViewerDll.Enums.SearchOption.Application
        If Me.ComboBox_searchIn.SelectedIndex = 2 Then searchIn = LogViewerDll.Enums.SearchOption.Website
        If Me.ComboBox_searchIn.SelectedIndex = 3 Then searchIn = LogViewerDll.Enums.SearchOption.DeletedFile
        If Me.ComboBox_searchIn.SelectedIndex = 4 Then searchIn = LogViewerDll.Enums.SearchOption.Printed
        If Me.ComboBox_searchIn.SelectedIndex = 5 Then searchIn = LogViewerDll.Enums.SearchOption.User
        If Me.ComboBox_searchIn.SelectedIndex = 6 Then searchIn = LogViewerDll.Enums.SearchOption.PC

        ' Stored now so a later double-click on a result knows which category the row came from.
        Me._CurrentSearchType = searchIn

        Dim strStartDate As String
        Dim strEndDate As String
        Dim strStartTime As String
        Dim strEndTime As String

        If Me.chkOneDate.Checked = True Then
            strStartDate = Me.ComboBox_dates.Text
            strEndDate = Me.ComboBox_dates.Text
            ' "All Dates" is compared in its translated form, because that is the text the combo
            ' box shows.
            If strStartDate = myLanguageResources.GetPhrase("All Dates") Then
                ' With only the "All Dates" entry, no real date exists and the click does nothing,
                ' with no message.
                If Me.ComboBox_dates.Items.Count < 2 Then Return
                ' Item 1 becomes the end date and the last item the start date, so the range is
                ' bounded by the two ends of the list.
                strEndDate = Me.ComboBox_dates.Items(1)
                strStartDate = Me.ComboBox_dates.Items(Me.ComboBox_dates.Items.Count - 1)
            End If
        Else
            strStartDate = Me.ComboBox_dateFrom.Text
            strEndDate = Me.ComboBox_dateTo.Text
            ' If From is later than To, the two are swapped, so the search always gets start <=
            ' end. CDate throws if either text is not a date.
            If CDate(strStartDate) > CDate(strEndDate) Then
                Dim strTemp As String
                strTemp = strEndDate
                strEndDate = strStartDate
                strStartDate = strTemp
            End If
        End If

        strStartTime = ""
        strEndTime = ""
        ' Invalid time text falls back to "00:00", the same value the LostFocus handlers put in
        ' the boxes.
        If IsDate(Me.txtStartTime.Text) Then
            strStartTime = Me.txtStartTime.Text
        Else
            strStartTime = "00:00"
        End If
        If IsDate(Me.txtEndTime.Text) Then
            strEndTime = Me.txtEndTime.Text
        Else
            strEndTime = "00:00"
        End If
        ' An end time of "00:00" means the whole day, so it becomes "23:59". Example: leaving both
        ' boxes at "00:00" gives 00:00 to 23:59.
        If strEndTime = "00:00" Then strEndTime = "23:59"

        Dim SearchType As LogViewerDll.Enums.SearchType = LogViewerDll.Enums.SearchType.StartsWith
        ' Exact matching wins if both boxes are checked. If neither is checked, StartsWith is
        ' used.
        If Me.chkContains.Checked Then SearchType = LogViewerDll.Enums.SearchType.Contains
        If Me.chkExact.Checked Then SearchType = LogViewerDll.Enums.SearchType.ExactIncludingCase

        ' The tree is cleared once, before the loop, so the results of every term build up in one
        ' list.
        Me.tvResults.Nodes.Clear()
        For Each strTerm As String In searchTerms
            ' Each term gets its own DoSearch call, and therefore its own worker thread.
            DoSearch(Me, strTerm, searchIn, strStartDate, strEndDate, strStartTime, strEndTime, SearchType)
        Next

    End Sub


    Public Sub DoSearch(ByRef SearchForm As frmLogViewerSearchForm, _
                        ByVal searchTerm As String, _
                        ByVal searchIn As LogViewerDll.Enums.SearchOption, _
                        ByVal strStartDate As String, _
                        ByVal strEndDate As String, _
                        ByVal strStartTime As String, _
                        ByVal strEndTime As String, _
                        ByVal searchType As LogViewerDll.Enums.SearchType)
        ' Nothing starts if ShowWaitForm returns False. The wait form stays up until
        ' AppendSearchResultsToUI calls HideWaitForm.
        If FrmLogViewerMain.ShowWaitForm(Me) Then
            ' The new thread replaces the shared WorkerThread reference on the main form, and
            ' IsBackground lets the process exit while it is still running.
            FrmLogViewerMain.WorkerThread = New Thread(New ParameterizedThreadStart(AddressOf FrmLogViewerMain.PerformOperationThread))
            FrmLogViewerMain.WorkerThread.IsBackground = True
            ' The arguments travel as one untyped Object array, so each value is identified only
            ' by its position: the operation first, then the form that receives the results, then
            ' the criteria.
            FrmLogViewerMain.WorkerThread.Start(New Object() {FrmLogViewerMain.EnumOperation.DoSearch, _
                                         SearchForm, _
                                         searchTerm, _
                                         searchIn, _
                                         strStartDate, _
                                         strEndDate, _
                                         strStartTime, _
                                         strEndTime, _
                                         searchType})
        End If
    End Sub

    Public Sub AppendSearchResultsToUI(ByVal listResults As List(Of LogViewerDll.Entry_SearchResult))
        ' InvokeLabel serves only as a control for checking the thread. Off the UI thread, the
        ' same call is queued to the UI thread with BeginInvoke, and this call returns at once.
        If InvokeLabel.InvokeRequired Then
            InvokeLabel.BeginInvoke(New AppendSearchResultsToUIDelegate(AddressOf AppendSearchResultsToUI), New Object() {listResults})
        Else
            ' BeginUpdate and EndUpdate wrap the whole batch so the tree redraws once, not once
            ' per row.
            Me.tvResults.BeginUpdate()
            For Each item As LogViewerDll.Entry_SearchResult In listResults
                Dim strItems(4) As String
                strItems(0) = item.User
                strItems(1) = item.PCName
                ' LogonTime is cut to its 24-hour time of day. CDate throws if the value cannot be
                ' read as a date.
                strItems(2) = CDate(item.LogonTime).ToString("HH:mm:ss")
                strItems(3) = item.EntryTime
                strItems(4) = item.Caption

                Dim prntNode As New DevComponents.AdvTree.Node()
                ' The node's Text fills the first column (Date). The five cells added next fill
                ' the User to Found Item columns, and the double-click and export handlers read
                ' them back in this order.
                prntNode.Text = item.Date
                For Each str As String In strItems
                    prntNode.Cells.Add(New DevComponents.AdvTree.Cell(str))
                Next
                Me.tvResults.Nodes.Add(prntNode)
                prntNode = Nothing
            Next
            Me.tvResults.EndUpdate()
            ' The wait form is closed after every batch, even an empty one.
            FrmLogViewerMain.HideWaitForm()
        End If
    End Sub

    Private Sub chkOneDate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOneDate.CheckedChanged
        ' Only the combo boxes for the chosen date mode stay enabled. Button_search checks the
        ' same checkbox to decide which boxes to read.
        If chkOneDate.Checked = True Then
            ComboBox_dates.Enabled = True
            ComboBox_dateFrom.Enabled = False
            ComboBox_dateTo.Enabled = False
        Else
            ComboBox_dates.Enabled = False
            ComboBox_dateFrom.Enabled = True
            ComboBox_dateTo.Enabled = True
        End If
    End Sub

    Private Sub frmLogViewerSearchForm_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FontChanged
    End Sub

    Private Sub frmLogViewerSearchForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' ComboBox_searchIn is reset here, after the constructor already set it.
        Me.ComboBox_searchIn.SelectedIndex = 0

        'Language
        Me.Text = "Taltetra - " & myLanguageResources.GetPhrase("LogViewer Search")
        lblDescription.Text = myLanguageResources.GetPhrase("Search the logs here.  Results are returned for your search criteria.  Double click a result to go to the log.")
        LabelX1.Text = myLanguageResources.GetPhrase("Search Criteria")
        lblInResource.Text = myLanguageResources.GetPhrase("In")
        lblTimeFrom.Text = myLanguageResources.GetPhrase("between")
        LabelX2.Text = myLanguageResources.GetPhrase("and")
        Label7.Text = myLanguageResources.GetPhrase("(leave 00:00 for all day)")
        lblOn.Text = myLanguageResources.GetPhrase("on")
        chkOneDate.Text = myLanguageResources.GetPhrase("the following date")
        chkBetweenTheDates.Text = myLanguageResources.GetPhrase("between")
        lblOr.Text = myLanguageResources.GetPhrase("or")
        Label3.Text = myLanguageResources.GetPhrase("and")
        LabelX3.Text = myLanguageResources.GetPhrase("using")
        chkContains.Text = myLanguageResources.GetPhrase("Partial Matching")
        chkExact.Text = myLanguageResources.GetPhrase("Exact Matching")
        btnExport.Text = myLanguageResources.GetPhrase("Export")
        Button_search.Text = myLanguageResources.GetPhrase("Search")
        lblSearchResults.Text = myLanguageResources.GetPhrase("Search Results")
        lblSearchFor.Text = myLanguageResources.GetPhrase("Search for")

        ' The items are renamed in place by index. The order must stay in line with the
        ' index-to-SearchOption mapping in Button_search_Click.
        ComboBox_searchIn.Items(0).text = myLanguageResources.GetPhrase("Window Captions")
        ComboBox_searchIn.Items(1).text = myLanguageResources.GetPhrase("Applications Used")
        ComboBox_searchIn.Items(2).text = myLanguageResources.GetPhrase("Websites Visited")
        ComboBox_searchIn.Items(3).text = myLanguageResources.GetPhrase("Deleted Files")
        ComboBox_searchIn.Items(4).text = myLanguageResources.GetPhrase("Printed Documents")
        ComboBox_searchIn.Items(5).text = myLanguageResources.GetPhrase("Users (computers they have used)")
        ComboBox_searchIn.Items(6).text = myLanguageResources.GetPhrase("Computers (which users have logged on)")

        ' The column order here must match the cell order built in AppendSearchResultsToUI.
        Me.tvResults.Columns(0).Text = myLanguageResources.GetPhrase("Date")
        Me.tvResults.Columns(1).Text = myLanguageResources.GetPhrase("User")
        Me.tvResults.Columns(2).Text = myLanguageResources.GetPhrase("Computer")
        Me.tvResults.Columns(3).Text = myLanguageResources.GetPhrase("Logon Time")
        Me.tvResults.Columns(4).Text = myLanguageResources.GetPhrase("Accessed")
        Me.tvResults.Columns(5).Text = myLanguageResources.GetPhrase("Found Item")
    End Sub

    Private Sub frmLogViewerSearchForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Me.txtSearchFor.Focus()
    End Sub

    Private Sub tvResults_NodeDoubleClick(ByVal sender As Object, ByVal e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles tvResults.NodeDoubleClick
        Dim strDate As String = ""
        Dim strUser As String = ""
        Dim strComputer As String = ""
        Dim strLogonTime As String = ""
        Dim strEntryTime As String = ""
        Dim strCaption As String = ""

        Dim selNode As DevComponents.AdvTree.Node
        selNode = e.Node

        ' Cell 0 is the node's Text (the date), and cells 1 to 5 are the values added in
        ' AppendSearchResultsToUI.
        strDate = selNode.Cells(0).Text
        strUser = selNode.Cells(1).Text
        strComputer = selNode.Cells(2).Text
        strLogonTime = selNode.Cells(3).Text
        strEntryTime = selNode.Cells(4).Text
        strCaption = selNode.Cells(5).Text

        ' The text is passed back exactly as displayed, including the logon time already cut to
        ' HH:mm:ss.
        FrmLogViewerMain.ShowResultItem(Me._CurrentSearchType, strDate, strUser, strComputer, strLogonTime, strEntryTime, strCaption)
    End Sub

    Private Sub txtStartTime_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtStartTime.LostFocus
        ' Replacing bad input on leaving the box keeps the field valid. Button_search_Click checks
        ' it again anyway.
        If IsDate(Me.txtStartTime.Text) = False Then
            Me.txtStartTime.Text = "00:00"
        End If
    End Sub

    Private Sub txtEndTime_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEndTime.LostFocus
        If IsDate(Me.txtEndTime.Text) = False Then
            Me.txtEndTime.Text = "00:00"
        End If
    End Sub

    Private Sub txtStartTime_ButtonCustomClick1(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtStartTime.ButtonCustomClick
        ' Resetting to "00:00" removes the limit at this end of the day. For the end box,
        ' Button_search_Click turns it into "23:59".
        Me.txtStartTime.Text = "00:00"
    End Sub

    Private Sub txtEndTime_ButtonCustomClick1(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEndTime.ButtonCustomClick
        Me.txtEndTime.Text = "00:00"
    End Sub

    Private Sub tvResults_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvResults.Click

    End Sub

    Private Sub btnExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExport.Click
        ' With no rows there is nothing to export, so the click does nothing and no dialog opens.
        If Me.tvResults.Nodes.Count <> 0 Then
            Dim StrBuilder As New StringBuilder
            SaveFileDialog1.Filter = "CSV comma seperated files (*.csv)|*.csv"
            If SaveFileDialog1.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return
            Dim strFilePath As String = SaveFileDialog1.FileName
            If strFilePath.Length > 0 Then

                'Write the header, for the file format
                StrBuilder.AppendLine(myLanguageResources.GetPhrase("Date, User, Computer, Logon Time, Accessed, Found Item"))

                For Each Node As DevComponents.AdvTree.Node In Me.tvResults.Nodes
                    ' Each value passes through CsvField before it is joined with commas. The Date
                    ' column comes from Node.Text, and the others from cells 1 to 5.
                    StrBuilder.AppendLine(CsvField(Node.Text) & "," & CsvField(Node.Cells(1).Text) & "," & CsvField(Node.Cells(2).Text) & "," & CsvField(Node.Cells(3).Text) & "," & CsvField(Node.Cells(4).Text) & "," & CsvField(Node.Cells(5).Text))
                Next

                ' If the write fails, the success message is skipped and the error is shown instead.
                Try
                    ' WriteAllText creates the file, or overwrites it if it already exists.
                    System.IO.File.WriteAllText(strFilePath, StrBuilder.ToString)
                    MessageBoxEx.Show(myLanguageResources.GetPhrase("Successfully Exported Results"), myLanguageResources.GetPhrase("Success"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBoxEx.Show(ex.Message, "Taltetra - " & myLanguageResources.GetPhrase("Export"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

            End If
        End If

    End Sub

    Private Sub frmLogViewerSearchForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)

    End Sub

    Private Sub ComboBox_searchIn_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox_searchIn.SelectedIndexChanged

    End Sub
End Class
