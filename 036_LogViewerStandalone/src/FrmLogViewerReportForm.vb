' Provides a report window that turns the chosen report type, date range, time window and name
' filters into a background report request, then shows the counted results as a sorted list with a
' pie chart of the top ten. Button_report_Click gathers and normalises the inputs, using
' GetReportDates for the date range, and passes them to ExecuteReport, which hands them to a
' worker thread owned by FrmLogViewerMain. Results come back through AppendReportResultsToUI,
' which moves onto the UI thread, calls DisplayReportResults and hides the wait form. The combo
' box's SelectedIndex chooses the filter labels in UpdateSearchTerms, and on report it chooses the
' column headings and search option. btnExport writes the current tree rows to a CSV file.
Imports Graphing.V3
Imports Graphing.V3.Pie

Public Class FrmLogViewerReportForm
    Inherits DevComponents.DotNetBar.Office2007Form
    ''' <summary>
    ''' Holds the list returned by LogViewerClient.GetDates(True) when the form loads.
    ''' </summary>
    Private _strDates As List(Of String)
    ''' <summary>
    ''' Fills both ByRef strings with yyyy-MM-dd dates from the checked period option. The caller
    ''' passes empty strings, so if no option is checked the start stays empty and the end is today.
    ''' </summary>
    Private Sub GetReportDates(ByRef strStartDate As String, ByRef strEndDate As String)
        If RadioButton_allDates.Checked Then
            ' All Dates uses a fixed early start so every logged date falls inside the range,
            ' ending today.
            strStartDate = "1970-01-01"
            strEndDate = Now.ToString("yyyy-MM-dd")
            Exit Sub
        End If
        ' Every remaining option except a particular date ends today, so the end is set once
        ' before the branches.
        strEndDate = Now.ToString("yyyy-MM-dd")
        If RadioButton_ParticularDate.Checked Then
            strStartDate = dtExactDate.Value.ToString("yyyy-MM-dd")
            ' A particular date is a one-day range, with start and end both set to the picked
            ' date.
            strEndDate = dtExactDate.Value.ToString("yyyy-MM-dd")
        ElseIf RadioButton_last3days.Checked Then
            ' AddDays(-2) gives three calendar days inclusive, today and the two before it;
            ' AddDays(-6) below likewise gives seven days.
            strStartDate = Now.AddDays(-2).ToString("yyyy-MM-dd")
        ElseIf RadioButton_lastWeek.Checked Then
            strStartDate = Now.AddDays(-6).ToString("yyyy-MM-dd")
        ElseIf RadioButton_lastMonth.Checked Then
            ' AddMonths keeps the day of the month, clamped to the last day when the earlier month
            ' is shorter.
            strStartDate = Now.AddMonths(-1).ToString("yyyy-MM-dd")
        End If
    End Sub
    ''' <summary>
    ''' Starts the report without blocking the UI. The terms arrive already stripped of wildcards,
    ''' and the flags say whether each term must match exactly.
    ''' </summary>
    Sub ExecuteReport(eWhat As LogViewerDll.Enums.SearchOption, _
                      strTerm1 As String, _
                      strTerm2 As String, _
                      strStartDate As String, _
                      strEndDate As String, _
                      strStartTime As String, _
                      strEndTime As String, _
                      userNameExact As Boolean, _
                      computerNameExact As Boolean)
        ' Proceeds only when the main form reports that its wait dialog was shown; otherwise
        ' nothing runs.
        If FrmLogViewerMain.ShowWaitForm(Me) Then
            ' Sets the shared flag on FrmLogViewerMain before the thread starts, so it is already
            ' set when the worker runs.
            FrmLogViewerMain.WaitingForReport = True
            FrmLogViewerMain.WorkerThread = New Threading.Thread(AddressOf FrmLogViewerMain.PerformOperationThread)
            ' A background thread does not keep the process alive if the application closes
            ' mid-report.
            FrmLogViewerMain.WorkerThread.IsBackground = True
            ' The worker receives one object array: operation, this form, 0, option, dates, times,
            ' terms, exact flags. The thread entry point reads it by position, so the order must
            ' not be changed here alone.
            FrmLogViewerMain.WorkerThread.Start(New Object() {FrmLogViewerMain.EnumOperation.DoReport, Me, 0, eWhat, strStartDate, strEndDate, strStartTime, strEndTime, strTerm1, strTerm2, userNameExact, computerNameExact})
        End If
    End Sub
    ''' <summary>
    ''' Clears the previous output, normalises dates, times and terms, then maps the combo index to
    ''' a search option and column headings and launches the report.
    ''' </summary>
    Private Sub Button_report_Click(sender As Object, e As EventArgs) Handles Button_report.Click
        Dim strStartDate As String = ""
        Dim strEndDate As String = ""
        Dim strStartTime As String = ""
        Dim strEndTime As String = ""
        'Clear evereything
        tvResults.Nodes.Clear()
        ' The image is detached before Dispose so the panel never paints a disposed image.
        Dim oldChart As Image = panelChart.BackgroundImage
        panelChart.BackgroundImage = Nothing
        If oldChart IsNot Nothing Then oldChart.Dispose()
        panelChart.Visible = False
        GetReportDates(strStartDate, strEndDate)
        ' An unparsable time is reset to midnight, both in the box and in the value sent.
        If IsDate(txtStartTime.Text) Then
            strStartTime = txtStartTime.Text
        Else
            txtStartTime.Text = "00:00"
            strStartTime = "00:00"
        End If
        If IsDate(txtEndTime.Text) Then
            strEndTime = txtEndTime.Text
        Else
            txtEndTime.Text = "00:00"
            strEndTime = "00:00"
        End If
        ' A midnight end time means the whole day, so it widens to 23:59, while a 00:00 start
        ' stays as the start of the day. For example, 00:00 to 00:00 searches 00:00 to 23:59.
        If strEndTime = "00:00" Then strEndTime = "23:59"

        Dim strTerm1 As String = ""
        Dim strTerm2 As String = ""
        Dim userNameExact As Boolean = True
        Dim computerNameExact As Boolean = True

        strTerm1 = txtTerm1.Text
        strTerm2 = txtTerm2.Text

        'If no report is selected - QUIT
        If ComboBox_report1.SelectedIndex = 0 Then Exit Sub
        'Get exact search term
        If strTerm1 <> "" Then
            ' A wildcard makes the match non-exact. Leading asterisks are dropped and only the
            ' text before the next asterisk is kept: "*jo*hn" becomes "jo", "smith*" becomes
            ' "smith", and "*" alone becomes an empty term.
            If strTerm1.Contains("*") Then
                strTerm1 = strTerm1.TrimStart("*"c).Split("*"c)(0)
                userNameExact = False
            End If
        End If
        If strTerm2 <> "" Then
            ' The same rule applies to the second term, but it clears computerNameExact instead.
            If strTerm2.Contains("*") Then
                strTerm2 = strTerm2.TrimStart("*"c).Split("*"c)(0)
                computerNameExact = False
            End If
        End If

        tvResults.Nodes.Clear()
        ' These indexes must match the item order set on load: 1 websites, 2 software, 3 PCs, 4
        ' user logons, 5 window time, 6 window count.
        Select Case ComboBox_report1.SelectedIndex
            Case 1
                tvResults.Columns(0).Text = myLanguageResources.GetPhrase("Visited") 'Visits count
                tvResults.Columns(1).Text = myLanguageResources.GetPhrase("Website")
                ExecuteReport(LogViewerDll.Enums.SearchOption.MostVisitedWebsites, strTerm1, strTerm2, strStartDate, strEndDate, strStartTime, strEndTime, userNameExact, computerNameExact)
            Case 2
                tvResults.Columns(0).Text = myLanguageResources.GetPhrase("Opened")
                tvResults.Columns(1).Text = myLanguageResources.GetPhrase("Application")
                ExecuteReport(LogViewerDll.Enums.SearchOption.MostUsedSoftware, strTerm1, strTerm2, strStartDate, strEndDate, strStartTime, strEndTime, userNameExact, computerNameExact)
            Case 3
                tvResults.Columns(0).Text = myLanguageResources.GetPhrase("Logons")
                tvResults.Columns(1).Text = myLanguageResources.GetPhrase("Computer")
                ' PC logons send an empty second term; the second box is hidden for this index.
                ExecuteReport(LogViewerDll.Enums.SearchOption.PCLogons, strTerm1, "", strStartDate, strEndDate, strStartTime, strEndTime, userNameExact, computerNameExact)
            Case 4
                tvResults.Columns(0).Text = myLanguageResources.GetPhrase("Logons")
                tvResults.Columns(1).Text = myLanguageResources.GetPhrase("User")
                ' For user logons the first box is labelled PC name, so its text goes in the
                ' second term slot. The exact flags are passed in swapped order, putting
                ' userNameExact, which came from the first box's wildcard, in the computer-name
                ' position.
                ExecuteReport(LogViewerDll.Enums.SearchOption.UserLogons, "", strTerm1, strStartDate, strEndDate, strStartTime, strEndTime, computerNameExact, userNameExact)
            Case 5
                tvResults.Columns(0).Text = myLanguageResources.GetPhrase("Time")
                tvResults.Columns(1).Text = myLanguageResources.GetPhrase("Window")
                ExecuteReport(LogViewerDll.Enums.SearchOption.ActiveWindows, strTerm1, strTerm2, strStartDate, strEndDate, strStartTime, strEndTime, userNameExact, computerNameExact)
            Case 6
                tvResults.Columns(0).Text = myLanguageResources.GetPhrase("Count") 'Window count
                tvResults.Columns(1).Text = myLanguageResources.GetPhrase("Window Caption")
                ExecuteReport(LogViewerDll.Enums.SearchOption.WindowCount, strTerm1, strTerm2, strStartDate, strEndDate, strStartTime, strEndTime, userNameExact, computerNameExact)
            Case 0
        End Select
        tvResults.ColumnsVisible = True

    End Sub

    ''' <summary>
    ''' Has the same signature as AppendReportResultsToUI so that method can re-post itself.
    ''' </summary>
    Private Delegate Sub AppendReportResultsToUIDelegate(ByVal listReportResults As List(Of LogViewerDll.ReportResult))
    ''' <summary>
    ''' If called off the UI thread, it re-queues itself with BeginInvoke and returns at once. The
    ''' queued call then runs on the UI thread, displays the results and hides the wait form.
    ''' </summary>
    Public Sub AppendReportResultsToUI(ByVal listReportResults As List(Of LogViewerDll.ReportResult))
        ' InvokeLabel serves only as the control whose thread is checked and used for marshalling.
        If InvokeLabel.InvokeRequired Then
            InvokeLabel.BeginInvoke(New AppendReportResultsToUIDelegate(AddressOf AppendReportResultsToUI), listReportResults)
            Exit Sub
        End If
        DisplayReportResults(listReportResults)
        FrmLogViewerMain.HideWaitForm()
    End Sub

    ''' <summary>
    ''' Rebuilds the tree and the chart from the list. It sorts the list in place, so the caller's
    ''' list order changes too.
    ''' </summary>
    Private Sub DisplayReportResults(listReportResults As List(Of LogViewerDll.ReportResult))
        Dim n As New DevComponents.AdvTree.Node
        ' The image is 135 px square and the pie is 115 px, which leaves 20 px of the image around
        ' the pie.
        Dim intChartDiameter As Integer = 135
        Dim chart As New PieChart
        Dim renderer As New Render
        Dim nodeBackColor As Color
        Dim element As DevComponents.DotNetBar.ElementStyle
        Dim intCount As Integer = 0
        chart.KeyTitle = ""
        chart.KeyTitleFontStyle = FontStyle.Bold
        chart.ImageSize = New Size(intChartDiameter, intChartDiameter)
        chart.AutoSize = False
        chart.Diameter = intChartDiameter - 20
        chart.GraphBorder = True
        chart.Thickness = 4
        chart.Color = Color.White

        ' BeginUpdate and EndUpdate batch all the node adds into one repaint.
        tvResults.BeginUpdate()
        tvResults.Nodes.Clear()
        ' An empty list shows a single placeholder node; an empty chart is still rendered below
        ' it.
        If listReportResults.Count = 0 Then
            n.Text = myLanguageResources.GetPhrase("No Results Found")
            tvResults.Nodes.Add(n)
        Else

            'Sort the result set
            listReportResults.Sort(AddressOf SortReportResults)
            ' After the descending sort the first ten rows hold the largest counts. Each gets a
            ' pie slice and the same text colour, so the list also works as the chart key.
            For Each reportResult In listReportResults
                intCount += 1
                n = New DevComponents.AdvTree.Node
                ' The count goes in the node text and the caption in the second cell, which
                ' matches the column headings and the Cells(1) read in the export.
                n.Text = reportResult.Count.ToString
                n.Cells.Add(New DevComponents.AdvTree.Cell(reportResult.Caption))
                'Color the top ten
                If intCount <= 10 Then
                    With chart
                        Select Case intCount
                            Case 1
                                nodeBackColor = Color.Red
                            Case 2
                                nodeBackColor = Color.Green
                            Case 3
                                nodeBackColor = Color.YellowGreen
                            Case 4
                                nodeBackColor = Color.Blue
                            Case 5
                                nodeBackColor = Color.Orange
                            Case 6
                                nodeBackColor = Color.Violet
                            Case 7
                                nodeBackColor = Color.Gray
                            Case 8
                                nodeBackColor = Color.Indigo
                            Case 9
                                nodeBackColor = Color.Pink
                            Case 10
                                nodeBackColor = Color.LimeGreen
                        End Select
                        ' Each slice takes the row's count and colour, with an empty label.
                        .PieSliceCollection.Add(New PieSlice(reportResult.Count, nodeBackColor, ""))
                        element = New DevComponents.DotNetBar.ElementStyle()
                        element.TextColor = nodeBackColor
                        n.Style = element
                    End With
                End If
                ' Rows after the tenth keep the default style and get no slice.
                tvResults.Nodes.Add(n)
            Next
        End If
        tvResults.EndUpdate(True)
        panelChart.BackgroundImageLayout = ImageLayout.Center
        ' The old bitmap is disposed after the swap, so replacing the chart does not pile up
        ' undisposed images.
        Dim oldChart As Image = panelChart.BackgroundImage
        panelChart.BackgroundImage = renderer.DrawChart(chart)
        If oldChart IsNot Nothing Then oldChart.Dispose()
        panelChart.Visible = True
    End Sub

    ''' <summary>
    ''' Orders by Count descending, so counts 3, 9, 5 sort to 9, 5, 3. Returning -1 when only x is
    ''' Nothing puts null entries first. List.Sort is not stable, so rows with equal counts may
    ''' appear in any order.
    ''' </summary>
    Private Function SortReportResults(x As LogViewerDll.ReportResult, ByVal y As LogViewerDll.ReportResult) As Integer
        If x Is Nothing Then
            If y Is Nothing Then
                ' If x is null and y is null, they're equal.
                Return 0
            Else
                ' If x is null and y is not null, y is greater.
                Return -1
            End If
        Else
            ' If x is not null...
            If y Is Nothing Then
                ' ...and y is null, x is greater.
                Return 1
            ElseIf x.Count = y.Count Then
                Return 0
            Else
                If x.Count > y.Count Then
                    Return -1
                Else
                    Return 1
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Also fires when Load sets index 1, so the first filter labels the user sees come from
    ''' UpdateSearchTerms.
    ''' </summary>
    Private Sub ComboBox_report1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_report1.SelectedIndexChanged
        Dim cmb As DevComponents.DotNetBar.Controls.ComboBoxEx = CType(sender, DevComponents.DotNetBar.Controls.ComboBoxEx)
        UpdateSearchTerms(cmb.Text, label_report1_1, label_report1_2, txtTerm2)
    End Sub
    ''' <summary>
    ''' Indexes 3 and 4 hide the second label and box because those reports take one term; indexes
    ''' 1, 2, 5 and 6 show both. Index 0 leaves everything as it was.
    ''' </summary>
    Private Sub UpdateSearchTerms(strSelectedText As String, termLabel1 As DevComponents.DotNetBar.LabelX, termLabel2 As DevComponents.DotNetBar.LabelX, termTextBox As TextBox)
        With ComboBox_report1
            Select Case .SelectedIndex
                Case 1
                    termLabel1.Text = myLanguageResources.GetPhrase("User name")
                    termLabel2.Text = myLanguageResources.GetPhrase("PC name")
                    termLabel2.Visible = True
                    termTextBox.Visible = True
                Case 2
                    termLabel1.Text = myLanguageResources.GetPhrase("User name")
                    termLabel2.Text = myLanguageResources.GetPhrase("PC name")
                    termLabel2.Visible = True
                    termTextBox.Visible = True
                Case 3
                    termLabel1.Text = myLanguageResources.GetPhrase("User name")
                    termLabel2.Visible = False
                    termTextBox.Visible = False
                Case 4
                    ' For user logons the first box is relabelled PC name, to match how
                    ' Button_report_Click routes its text into the second term.
                    termLabel1.Text = myLanguageResources.GetPhrase("PC name")
                    termLabel2.Visible = False
                    termTextBox.Visible = False
                Case 5
                    termLabel1.Text = myLanguageResources.GetPhrase("User name")
                    termLabel2.Text = myLanguageResources.GetPhrase("PC name")
                    termLabel2.Visible = True
                    termTextBox.Visible = True
                Case 6
                    termLabel1.Text = myLanguageResources.GetPhrase("User name")
                    termLabel2.Text = myLanguageResources.GetPhrase("PC name")
                    termLabel2.Visible = True
                    termTextBox.Visible = True
                Case 7
                    termLabel1.Text = myLanguageResources.GetPhrase("User name")
                    termLabel2.Text = myLanguageResources.GetPhrase("PC name")
                    termLabel2.Visible = True
                    termTextBox.Visible = True
                Case 0
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Translates all captions, loads the dates, then selects the first real report, which raises
    ''' SelectedIndexChanged and relabels the filter boxes.
    ''' </summary>
    Private Sub FrmLogViewerReportForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Taltetra - " & myLanguageResources.GetPhrase("LogViewer Generate Report")
        Me.lblDescription.Text = myLanguageResources.GetPhrase("Generate a log report.")
        Me.lblTypeOfReport.Text = myLanguageResources.GetPhrase("Type of Report")
        Me.label_report1_1.Text = myLanguageResources.GetPhrase("User name")
        Me.label_report1_2.Text = myLanguageResources.GetPhrase("PC Name")
        Me.Label3.Text = myLanguageResources.GetPhrase("(leave blank to search all computer and/or user logs)")
        Me.Label1.Text = myLanguageResources.GetPhrase("Report Period")
        Me.RadioButton_ParticularDate.Text = myLanguageResources.GetPhrase("Particular Date")
        Me.RadioButton_last3days.Text = myLanguageResources.GetPhrase("last 3 days")
        Me.RadioButton_lastWeek.Text = myLanguageResources.GetPhrase("last week")
        Me.RadioButton_lastMonth.Text = myLanguageResources.GetPhrase("last Month")
        Me.RadioButton_allDates.Text = myLanguageResources.GetPhrase("All Dates")
        Me.Label5.Text = myLanguageResources.GetPhrase("Between the following times")
        Me.LabelX2.Text = myLanguageResources.GetPhrase("and")
        Me.LabelX1.Text = myLanguageResources.GetPhrase("(leave 00:00 for all day)")
        Me.btnExport.Text = myLanguageResources.GetPhrase("Export")
        Me.Button_report.Text = myLanguageResources.GetPhrase("Report")
        ' If any item is missing or a set fails, the remaining items keep their designer text and
        ' the exception is discarded.
        Try
            Me.ComboBox_report1.Items(0).text = myLanguageResources.GetPhrase("No Report")
            Me.ComboBox_report1.Items(1).text = myLanguageResources.GetPhrase("Most Visited Websites")
            Me.ComboBox_report1.Items(2).text = myLanguageResources.GetPhrase("Most Used Software")
            Me.ComboBox_report1.Items(3).text = myLanguageResources.GetPhrase("Most Used PCs")
            Me.ComboBox_report1.Items(4).text = myLanguageResources.GetPhrase("Most Frequent User Logons")
            Me.ComboBox_report1.Items(5).text = myLanguageResources.GetPhrase("Longest Time Used (Window caption)")
            Me.ComboBox_report1.Items(6).text = myLanguageResources.GetPhrase("Most Common Window Caption")
        Catch ex As Exception

        End Try
        _strDates = LogViewerClient.GetDates(True)
        ComboBox_report1.SelectedIndex = 1 'select most visited webistes by default
        ' Defaults the particular-date picker to today.
        dtExactDate.Value = Now
    End Sub

    Private Sub ComboBox_timeFromHr_SelectedIndexChanged(sender As Object, e As EventArgs)
    End Sub

    Private Sub txtStartTime_LostFocus(sender As Object, e As EventArgs) Handles txtStartTime.LostFocus
        ' Applies the same midnight fallback used on report, here when focus leaves the box.
        If Not IsDate(txtStartTime.Text) Then txtStartTime.Text = "00:00"
    End Sub

    Private Sub txtEndTime_LostFocus(sender As Object, e As EventArgs) Handles txtEndTime.LostFocus
        If Not IsDate(txtEndTime.Text) Then txtEndTime.Text = "00:00"
    End Sub

    Private Sub txtStartTime_ButtonCustomClick1(sender As Object, e As EventArgs) Handles txtStartTime.ButtonCustomClick
        ' The custom button resets to 00:00, which means start of day for the start time and whole
        ' day for the end time.
        txtStartTime.Text = "00:00"
    End Sub

    Private Sub txtEndTime_ButtonCustomClick1(sender As Object, e As EventArgs) Handles txtEndTime.ButtonCustomClick
        txtEndTime.Text = "00:00"
    End Sub

    Private Sub FrmLogViewerReportForm_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Column 1 takes the width left after column 0 and a 40 px allowance, with a floor of 100.
        ' For example, a 500 px tree with an 80 px first column gives 380.
        Dim newWidth As Integer = tvResults.Width - tvResults.Columns(0).Width.Absolute - 40
        If newWidth < 100 Then newWidth = 100
        tvResults.Columns(1).Width.Absolute = newWidth
    End Sub

    ''' <summary>
    ''' Writes a header row, then one line per top-level node with the count and the caption. The No
    ''' Results Found placeholder is exported too, with an empty caption because it has no second
    ''' cell.
    ''' </summary>
    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        If tvResults.Nodes.Count = 0 Then Exit Sub
        Dim sb As New Text.StringBuilder
        SaveFileDialog1.Filter = "CSV comma seperated files (*.csv)|*.csv"
        If SaveFileDialog1.ShowDialog() <> DialogResult.OK Then Exit Sub
        Dim strFileName As String
        strFileName = SaveFileDialog1.FileName
        If strFileName.Length > 0 Then
            sb.AppendLine(myLanguageResources.GetPhrase("Count") & "," & myLanguageResources.GetPhrase("Resource"))
            For Each row As DevComponents.AdvTree.Node In tvResults.Nodes
                sb.AppendLine(CsvField(row.Text) & "," & CsvField(If(row.Cells.Count > 1, row.Cells(1).Text, "")))
            Next
            ' A failed write is caught and ignored, so no success message appears.
            Try
                System.IO.File.WriteAllText(strFileName, sb.ToString)
                DevComponents.DotNetBar.MessageBoxEx.Show(myLanguageResources.GetPhrase("Successfully Exported Results"), myLanguageResources.GetPhrase("Success"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub FrmLogViewerReportForm_FormClosed(sender As Object, e As FormClosedEventArgs)
        FrmLogViewerMain.CloseReportForm()
    End Sub

    Private Sub RadioButton_ParticularDate_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton_ParticularDate.CheckedChanged
        ' The date picker is enabled only while the particular-date option is checked.
        dtExactDate.Enabled = RadioButton_ParticularDate.Checked
    End Sub

    Private Sub panelChart_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub PanelEx1_Click(sender As Object, e As EventArgs) Handles PanelEx1.Click

    End Sub
End Class
