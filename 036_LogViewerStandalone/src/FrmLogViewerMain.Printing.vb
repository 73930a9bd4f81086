Imports DevComponents
Imports LogViewerDLL.LogViewer
Imports LogViewerDLL.ApplicationLog
Imports LogViewerDLL.LogFileName
Imports LogViewerDLL.PrintoutLog
Imports LogViewerDLL.DeletedFilesLog
Imports LogViewerDLL.WindowsCaptionsLog
Imports LogViewerDLL.ViolationLog
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports System.Drawing.Printing
Imports System.Math
Imports System.IO


Partial Public Class FrmLogViewerMain


  Inherits DevComponents.DotNetBar.Office2007Form

#Region "Class variables"

  '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
  '' The following variables are for printing the user logs
  '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

#End Region

#Region "Dates treeview"

  ''' <summary>
  ''' Node levels of the dates tree: 0 is a day, 1 a year, 2 a month, 3 a user logon session.
  ''' btnPrint_Click relies on the same levels.
  ''' </summary>
  Private Sub DatesNodeClick(ByVal pNode As Node)
    Select Case pNode.Level
      Case 0
        ' DAY SELECTED - root node    
        HideLogTabs()
        ' The day node's text is passed on as the day to summarise.
        ShowViolationSummary(pNode.Text)

      Case 1 'year
        HideLogTabs()

      Case 2 'month
        HideLogTabs()

      Case 3
        'we have a user selected so show their rich log tabs
        ShowLogTabs()
        ' Tabs are shown before the session logs are loaded into them.
        ShowUserSummaryAndLogs(pNode)
    End Select
  End Sub

  Private Sub HideLogTabs()
    Me.tabApplications.Visible = False
    Me.tabWebsites.Visible = False
    Me.tabWindows.Visible = False
    Me.tabDeletedFiles.Visible = False
  End Sub

  Private Sub ShowLogTabs()
    Me.tabApplications.Visible = True
    Me.tabWebsites.Visible = True
    Me.tabWindows.Visible = True
    Me.tabDeletedFiles.Visible = True
    Me.tabPrintouts.Visible = True
  End Sub

  Private Sub tvDates_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tvDates.Click
  End Sub


#End Region

#Region "TabItem Functions"

  Private Sub tabs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabs.Click
  End Sub

  Private Sub tabs_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabs.SizeChanged
  End Sub

  ''' <summary>
  ''' Fits the fill column of each tree to the tree's width, keeping the other columns at their set
  ''' widths. Stop sits outside the Try, so each Start gives exactly one pass, even when the columns
  ''' are not there yet.
  ''' </summary>
  Private Sub tmrResizeTreeviews_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrResizeTreeviews.Tick
    Try
      Dim iTotalColEndProefixed As Integer
      Dim iTotalColEndAutoSize As Integer
      Dim iWidthMinusFixedCols As Integer

      '-----------------------------------------------------------------------------------------------
      'set treeview to force same ColumnWidth as header variable width (tree view default); 
      '-----------------------------------------------------------------------------------------------
      
      'tvWindows    - fixed width col0 and col2, autoWidth final column
      iTotalColEndProefixed = tvWindows.Columns(0).Width.Absolute + tvWindows.Columns(2).Width.Absolute
      ' A 35 pixel margin is kept. Example: tree 600 wide, column 0 at 120 and column 2 at 100
      ' gives column 1 600 - 220 - 35 = 345.
      iWidthMinusFixedCols = tvWindows.Width - iTotalColEndProefixed - 35
      tvWindows.Columns(1).Width.Absolute = iWidthMinusFixedCols

      'tvApplications - fixed width col0 and col2, autoWidth final column
      iTotalColEndProefixed = tvApplications.Columns(0).Width.Absolute + tvApplications.Columns(2).Width.Absolute
      iWidthMinusFixedCols = tvApplications.Width - iTotalColEndProefixed - 35
      tvApplications.Columns(1).Width.Absolute = iWidthMinusFixedCols
      ' The fill column never drops below 50, even on a narrow tree.
      If tvApplications.Columns(1).Width.Absolute < 50 Then
        tvApplications.Columns(1).Width.Absolute = 50
      End If

      'tvWebsites     - fixed width col0, autoWidth final column
      iTotalColEndProefixed = tvWebsites.Columns(0).Width.Absolute
      iWidthMinusFixedCols = tvWebsites.Width - iTotalColEndProefixed - 35
      tvWebsites.Columns(1).Width.Absolute = iWidthMinusFixedCols
      If tvWebsites.Columns(1).Width.Absolute < 50 Then
        tvWebsites.Columns(1).Width.Absolute = 50
      End If

      'tvPrintouts    - fluid width cols excep col2, autoWidth final column
      iTotalColEndAutoSize = (tvPrintouts.Columns(0).Width.Absolute + _
                              tvPrintouts.Columns(1).Width.Absolute + _
                              tvPrintouts.Columns(3).Width.Absolute + _
                              tvPrintouts.Columns(4).Width.Absolute + _
                              tvPrintouts.Columns(2).Width.Absolute) = (tvPrintouts.Width - iTotalColEndProefixed - 35)

      ' The printer column is kept at least 50 wide.
      If tvPrintouts.Columns(2).Width.Absolute < 50 Then
        tvPrintouts.Columns(2).Width.Absolute = 50
      End If

      'tvDeletedFiles - fluid width col(1)
      iTotalColEndProefixed = tvDeletedFiles.Columns(0).Width.Absolute
      iWidthMinusFixedCols = tvDeletedFiles.Width - iTotalColEndProefixed - 35
      tvDeletedFiles.Columns(1).Width.Absolute = iWidthMinusFixedCols
      If tvDeletedFiles.Columns(1).Width.Absolute < 50 Then
        tvDeletedFiles.Columns(1).Width.Absolute = 50
      End If

      'tvviolations - fluid width col(5)
      iTotalColEndProefixed = tvViolations.Columns(0).Width.Absolute + _
                              tvViolations.Columns(1).Width.Absolute + _
                              tvViolations.Columns(2).Width.Absolute + _
                              tvViolations.Columns(3).Width.Absolute + _
                              tvViolations.Columns(4).Width.Absolute + _
                              tvViolations.Columns(6).Width.Absolute + _
                              tvViolations.Columns(7).Width.Absolute + _
                              tvViolations.Columns(8).Width.Absolute
      ' Eight fixed columns and a 50 pixel margin are subtracted; column 5 takes the rest.
      iWidthMinusFixedCols = tvViolations.Width - iTotalColEndProefixed - 50
      tvViolations.Columns(5).Width.Absolute = iWidthMinusFixedCols
      ' AutoSize runs first, but the width is then forced to 50, so 50 is the final width.
      If tvViolations.Columns(5).Width.Absolute < 50 Then
        tvViolations.Columns(5).AutoSize()
        tvViolations.Columns(5).Width.Absolute = 50
      End If

      '-----------------------------------------------------------------

      tvViolations.RecalcLayout()
      tvDeletedFiles.RecalcLayout()
      tvPrintouts.RecalcLayout()
      tvWindows.RecalcLayout()
      tvWebsites.RecalcLayout()
      tvApplications.RecalcLayout()

    Catch ex As Exception
      'do nothing - cols do not exist - possible 1st run through
    End Try
    'we dont want all the extra stuff so dont restart the timer event
    tmrResizeTreeviews.Stop()
  End Sub


#End Region

#Region "Todays Violations Summary and button click events"

  Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click, ButtonItem2.Click
    Try
      ' Passing Me as owner keeps the search window above this form. Any error opening it is
      ' swallowed.
      frmLogViewerSearchForm.Show(Me)
    Catch ex As Exception

    End Try


  End Sub

  
  Private Sub tvViolations_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tvViolations.Click
    
  End Sub

  'triggered when the column header is clicked on 
  Private Sub tvViolations_ColumnHeaderMouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvViolations.ColumnHeaderMouseDown
    ' Only the first header reporting the mouse down is sorted.
    For Each c As ColumnHeader In tvViolations.Columns
      If c.IsMouseDown Then
        c.Sort()
        Exit For
      End If
    Next
  End Sub

  'triggered when a node is clicked on
  Private Sub tvViolations_NodeClick(ByVal sender As System.Object, ByVal e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles tvViolations.NodeClick

  End Sub


#End Region

#Region "Right Hand side Summary display functions"
  Private Sub panelDaySummary_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles panelDaySummary.Paint

  End Sub

  Private Sub btnReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReport.Click
    Try
      ' Opened with this form as owner. Any error is swallowed.
      FrmLogViewerReportForm.Show(Me)
    Catch ex As Exception

    End Try
  End Sub

  Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
    Try
      ' Only a day (level 0) or a logon session (level 3) can be printed. With no node selected
      ' the exception is swallowed and nothing happens.
      If tvDates.SelectedNode.Level = 0 Then
        PrintTodaysViolations()
      ElseIf tvDates.SelectedNode.Level = 3 Then
        PrintUserLogs()
      Else
        ' Reached for year and month nodes.
        MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("In order to print a users session log you need to select a logon time", Nothing) & vbNewLine & vbNewLine & _
                            myLanguageResources.GetPhrase("To choose a logon time you must expand a user, then the computer they were using and choose a logon time", Nothing), _
                        "Taltetra - " & myLanguageResources.GetPhrase("Export User Logs", Nothing), _
                        MessageBoxButtons.OK, _
                        MessageBoxIcon.Exclamation, _
                        MessageBoxDefaultButton.Button1, _
                        True)
      End If

    Catch ex As Exception

    End Try
  End Sub

    Private Sub PrintTodaysViolations()
        ' Checked before the print dialog, so an empty list never opens it.
        If tvViolations.Nodes.Count = 0 Then
            MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("There are no captures to print for today", Nothing), _
                              "Taltetra - " & myLanguageResources.GetPhrase("Print Logs", Nothing), _
                              MessageBoxButtons.OK, _
                              MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Try
            Dim Dialog As New PrintDialog()
            PrintDocument_entries.DefaultPageSettings.Landscape = True
            Dialog.Document = PrintDocument_violations
            If Dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                _iCurrentPageNum = 1
                _iCurrentPrintYPos = 0

                PrintDocument_violations.Print()

                MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("Print was successfully sent to the printer", Nothing), _
                                  "Taltetra - " & myLanguageResources.GetPhrase("Print Logs", Nothing), _
                                  MessageBoxButtons.OK, _
                                  MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBoxEx.Show(Me, _
                              "Error: " & ex.ToString, _
                              "Taltetra - " & myLanguageResources.GetPhrase("Print Logs", Nothing), _
                              MessageBoxButtons.OK, _
                              MessageBoxIcon.Error)
        End Try
    End Sub

  ''' <summary>
  ''' Printing goes ahead if any one of the five session trees has rows. tvViolations is not part of
  ''' this check, even though the options can include it.
  ''' </summary>
  Private Sub PrintUserLogs()
    'ensure we have some user logs to print
    If tvApplications.Nodes.Count = 0 AndAlso _
        tvDeletedFiles.Nodes.Count = 0 AndAlso _
        tvPrintouts.Nodes.Count = 0 AndAlso _
        tvWebsites.Nodes.Count = 0 AndAlso _
        tvWindows.Nodes.Count = 0 Then

      MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("There are no logs to print, please choose a users logon session before pressing print", Nothing), _
                        "Taltetra - " & myLanguageResources.GetPhrase("Print Logs", Nothing), _
                        MessageBoxButtons.OK, _
                        MessageBoxIcon.Exclamation)
      Exit Sub
    End If

    ' Any result other than Cancel goes on to print.
    If FrmLogViewerPrintOptions.ShowDialog(Me) <> Windows.Forms.DialogResult.Cancel Then
      ' The options are copied into fields before the dialog is disposed. Every PrintPage call
      ' reads these fields, so they hold for all pages of one job.
      _bPrintApps = FrmLogViewerPrintOptions.WantApps
      _bPrintDeletedFiles = FrmLogViewerPrintOptions.WantDeletedFiles
      _bPrintPrintedDocs = FrmLogViewerPrintOptions.WantPrintedDocs
      _bPrintURLs = FrmLogViewerPrintOptions.WantURLs
      _bPrintWindowCaps = FrmLogViewerPrintOptions.WantWindowCaptions
      _bPrintViolations = FrmLogViewerPrintOptions.WantViolations

      FrmLogViewerPrintOptions.Dispose()

      Try
        Dim Dialog As New PrintDialog()
        PrintDocument_entries.DefaultPageSettings.Landscape = True
        ' Binding the document to the dialog makes the printer chosen there apply to that
        ' document.
        Dialog.Document = PrintDocument_entries
        If Dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
          ' Paging state must be reset before every job. Otherwise the skip offset left by an
          ' earlier print would hide the start of this report.
          _iCurrentPageNum = 1
          _iCurrentPrintYPos = 0

          ' Print raises PrintPage once per page until a call ends with HasMorePages False. The
          ' success message follows only after that.
          PrintDocument_entries.Print()

          MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("Print was successfully sent to the printer", Nothing), _
                            "Taltetra - " & myLanguageResources.GetPhrase("Print Logs", Nothing), _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)
        End If
      Catch ex As Exception
        ' ex.ToString shows the exception type, message and stack trace, not just the message.
        MessageBoxEx.Show(Me, _
                          "Error: " & ex.ToString, _
                          "Taltetra - " & myLanguageResources.GetPhrase("Print Logs", Nothing), _
                          MessageBoxButtons.OK, _
                          MessageBoxIcon.Error)
      End Try
    End If
  End Sub

    ''' <summary>
    ''' Every page rebuilds the full report from the first line. Lines that went out on earlier
    ''' pages are skipped by position in PrintText, not by any index, so the order of sections and
    ''' lines must stay the same between calls.
    ''' </summary>
    Private Sub PrintDocument_entries_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument_entries.PrintPage
        ' Both counters start at 40, so the first drawn line on every page sits 40 down.
        ' iTotalYPos is passed ByRef and grows for every line, drawn or skipped. iPageNumDY grows
        ' only for drawn lines.
        Dim iPageNumDY As Integer = 40 'the number of lines printed on the current page during this print cycle
        Dim iTotalYPos As Integer = 40 'the absolute number of lines printed 

        ' The header and summary are drawn before any page-break check, so they have to fit on the
        ' first page. On later pages their positions fall below the saved offset and they are
        ' skipped.
        iPageNumDY += PrintText("*******************************************", 10, iTotalYPos, 16, iPageNumDY, e.Graphics)
        iPageNumDY += PrintText("Taltetra Active Log Report", 14, iTotalYPos, 24, iPageNumDY, e.Graphics)
        iPageNumDY += PrintText("*******************************************", 10, iTotalYPos, 40, iPageNumDY, e.Graphics)

        ' Expects the full path of a level 3 dates node to split on ";" into at least four parts:
        ' log date, user, computer and logon time. Empty parts are dropped, which shifts the
        ' indexes. Fewer than four parts throws here.
        Dim strArr() As String = tvDates.SelectedNode.FullPath.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
        Dim strLogDate As String = strArr(0)
        Dim strUserName As String = strArr(1)
        Dim strComputerName As String = strArr(2)
        Dim strLogonDate As String = strArr(3)
        iPageNumDY += PrintText("Printed :        " & DateTime.Now.ToString, 10, iTotalYPos, 20, iPageNumDY, e.Graphics)
        iPageNumDY += PrintText("Date of log :    " & strLogDate, 10, iTotalYPos, 20, iPageNumDY, e.Graphics)
        iPageNumDY += PrintText("Username :       " & strUserName, 10, iTotalYPos, 20, iPageNumDY, e.Graphics)
        iPageNumDY += PrintText("Computer :       " & strComputerName, 10, iTotalYPos, 20, iPageNumDY, e.Graphics)
        iPageNumDY += PrintText("Date of log :    " & strLogonDate, 10, iTotalYPos, 20, iPageNumDY, e.Graphics)
        iPageNumDY += PrintText("*******************************************", 10, iTotalYPos, 40, iPageNumDY, e.Graphics)

        ' These counts are Nodes.Count of each tree, so they count top-level rows only.
        If _bPrintWindowCaps Then
            iPageNumDY += PrintText(tvWindows.Nodes.Count.ToString & " windows logged", 10, iTotalYPos, 20, iPageNumDY, e.Graphics)
        End If
        If _bPrintDeletedFiles Then
            iPageNumDY += PrintText(tvDeletedFiles.Nodes.Count.ToString & " deleted files logged", 10, iTotalYPos, 20, iPageNumDY, e.Graphics)
        End If
        If _bPrintPrintedDocs Then
            iPageNumDY += PrintText(tvPrintouts.Nodes.Count.ToString & " printed docs logged", 10, iTotalYPos, 20, iPageNumDY, e.Graphics)
        End If
        If _bPrintApps Then
            iPageNumDY += PrintText(tvApplications.Nodes.Count.ToString & " applications logged", 10, iTotalYPos, 40, iPageNumDY, e.Graphics)
        End If
        If _bPrintViolations Then
            iPageNumDY += PrintText(tvViolations.Nodes.Count.ToString & " captures logged", 10, iTotalYPos, 40, iPageNumDY, e.Graphics)
        End If

        If _bPrintWindowCaps Then
            iPageNumDY += PrintText("    Windows Captions Log", 14, iTotalYPos, 40, iPageNumDY, e.Graphics)
            iPageNumDY += PrintText("    [Time / Window Caption / Handle / Open|Closed / Time Open]", 10, iTotalYPos, 20, iPageNumDY, e.Graphics)

            For Each wnode As Node In tvWindows.Nodes
                Dim strLogLine As String = ""
                ' Only top-level rows are walked; child nodes are not printed. Each cell is
                ' prefixed with four spaces and the line with four more. For example, cells
                ' "10:01" and "Notepad" become eight spaces, "10:01", four spaces, "Notepad".
                For Each cell As Cell In wnode.Cells
                    strLogLine &= "    " & cell.Text
                Next
                'log the text to the printer here
                iPageNumDY += PrintText("    " & strLogLine, 10, iTotalYPos, 20, iPageNumDY, e.Graphics)
                'determine if we have less than x lines left of the page and we need to print on a new page
                If NeedNewPage(iPageNumDY, e) Then Return
            Next
        End If

        If _bPrintURLs Then
            iPageNumDY += PrintText(" ", 10, iTotalYPos, 40, iPageNumDY, e.Graphics)

            ' Leaving early ends this page with HasMorePages already set. On the next call the
            ' lines already drawn are skipped and the section resumes from the first undrawn line.
            If NeedNewPage(iPageNumDY, e) Then GoTo finish

            iPageNumDY += PrintText("    Website Log", 14, iTotalYPos, 40, iPageNumDY, e.Graphics)

            If NeedNewPage(iPageNumDY, e) Then GoTo finish

            iPageNumDY += PrintText("    [Time Viewed / Address]", 10, iTotalYPos, 20, iPageNumDY, e.Graphics)

            If NeedNewPage(iPageNumDY, e) Then GoTo finish

            For Each wnode As Node In tvWebsites.Nodes
                Dim strLogLine As String = ""
                For Each cell As Cell In wnode.Cells
                    strLogLine &= "    " & cell.Text
                Next
                'log the text to the printer here
                iPageNumDY += PrintText("    " & strLogLine, 10, iTotalYPos, 20, iPageNumDY, e.Graphics)
                'determine if we have less than x lines left of the page and we need to print on a new page
                If NeedNewPage(iPageNumDY, e) Then Return
            Next
        End If

        If _bPrintApps Then
            iPageNumDY += PrintText(" ", 10, iTotalYPos, 40, iPageNumDY, e.Graphics)

            If NeedNewPage(iPageNumDY, e) Then GoTo finish

            iPageNumDY += PrintText("    Application Log", 14, iTotalYPos, 40, iPageNumDY, e.Graphics)

            If NeedNewPage(iPageNumDY, e) Then GoTo finish

            iPageNumDY += PrintText("    [Time Used / Program Name / Process Id / Open|Closed / Time Open]", 10, iTotalYPos, 20, iPageNumDY, e.Graphics)

            If NeedNewPage(iPageNumDY, e) Then GoTo finish

            For Each wnode As Node In tvApplications.Nodes
                Dim strLogLine As String = ""
                For Each cell As Cell In wnode.Cells
                    strLogLine &= "    " & cell.Text
                Next
                'log the text to the printer here
                iPageNumDY += PrintText("    " & strLogLine, 10, iTotalYPos, 20, iPageNumDY, e.Graphics)
                'determine if we have less than x lines left of the page and we need to print on a new page
                If NeedNewPage(iPageNumDY, e) Then Return
            Next
        End If

        If _bPrintPrintedDocs Then
            iPageNumDY += PrintText(" ", 10, iTotalYPos, 40, iPageNumDY, e.Graphics)

            If NeedNewPage(iPageNumDY, e) Then GoTo finish

            iPageNumDY += PrintText("    Printed Documents Log", 14, iTotalYPos, 40, iPageNumDY, e.Graphics)

            If NeedNewPage(iPageNumDY, e) Then GoTo finish

            iPageNumDY += PrintText("    [Time Printed / Printer Name / Document Name / Pages / Copies]", 10, iTotalYPos, 20, iPageNumDY, e.Graphics)

            If NeedNewPage(iPageNumDY, e) Then GoTo finish

            For Each wnode As Node In tvPrintouts.Nodes
                Dim strLogLine As String = ""
                For Each cell As Cell In wnode.Cells
                    strLogLine &= "    " & cell.Text
                Next
                'log the text to the printer here
                iPageNumDY += PrintText("    " & strLogLine, 10, iTotalYPos, 20, iPageNumDY, e.Graphics)
                'determine if we have less than x lines left of the page and we need to print on a new page
                If NeedNewPage(iPageNumDY, e) Then Return
            Next
        End If

        If _bPrintDeletedFiles Then
            iPageNumDY += PrintText(" ", 10, iTotalYPos, 40, iPageNumDY, e.Graphics)

            If NeedNewPage(iPageNumDY, e) Then GoTo finish

            iPageNumDY += PrintText("    Deleted Files Log", 14, iTotalYPos, 40, iPageNumDY, e.Graphics)

            If NeedNewPage(iPageNumDY, e) Then GoTo finish

            iPageNumDY += PrintText("    [Time Deleted / File Name]", 10, iTotalYPos, 20, iPageNumDY, e.Graphics)

            If NeedNewPage(iPageNumDY, e) Then GoTo finish

            For Each wnode As Node In tvDeletedFiles.Nodes
                Dim strLogLine As String = ""
                For Each cell As Cell In wnode.Cells
                    strLogLine &= "    " & cell.Text
                Next
                'log the text to the printer here
                iPageNumDY += PrintText("    " & strLogLine, 10, iTotalYPos, 20, iPageNumDY, e.Graphics)
                'determine if we have less than x lines left of the page and we need to print on a new page
                If NeedNewPage(iPageNumDY, e) Then Return
            Next
        End If

        If _bPrintViolations Then
            iPageNumDY += PrintText(" ", 10, iTotalYPos, 40, iPageNumDY, e.Graphics)

            If NeedNewPage(iPageNumDY, e) Then GoTo finish

            iPageNumDY += PrintText("    Captures Log", 14, iTotalYPos, 40, iPageNumDY, e.Graphics)

            If NeedNewPage(iPageNumDY, e) Then GoTo finish

            iPageNumDY += PrintText("    [Time / Type / Reason / Image]", 10, iTotalYPos, 20, iPageNumDY, e.Graphics)

            If NeedNewPage(iPageNumDY, e) Then GoTo finish

            For Each wnode As Node In tvViolations.Nodes
                Dim strLogLine As String = ""
                For Each cell As Cell In wnode.Cells
                    strLogLine &= "    " & cell.Text
                Next
                'log the text to the printer here
                iPageNumDY += PrintText("    " & strLogLine, 10, iTotalYPos, 20, iPageNumDY, e.Graphics)
                'determine if we have less than x lines left of the page and we need to print on a new page
                If NeedNewPage(iPageNumDY, e) Then Return
            Next
        End If
' Reaching here without a page break leaves HasMorePages False, which ends the print job.
finish:
    End Sub

  ''' <summary>
  ''' Function to determine if we have gotten to the end of the page and we need to go to a new page and how many lines of text are on the page so far
  ''' </summary>
  ''' <param name="currentYpos"></param>
  ''' <param name="printer"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function NeedNewPage(ByVal currentYpos As Integer, ByRef printer As System.Drawing.Printing.PrintPageEventArgs) As Boolean
    Dim bResult As Boolean = False

    ' Breaks once the page-relative Y is within 40 of the page height. For example, a page 850
    ' high breaks once Y reaches 810. Returning True sets HasMorePages, so the PrintPage handler
    ' runs again and walks the whole report from the top.
    If currentYpos >= printer.PageBounds.Height - 40 Then
      'Set all the necessary variables to allow the method to be called again for the next page of the print document
      printer.HasMorePages = True
      'increment the current page number
      _iCurrentPageNum += 1
      'advance the skip position past the lines this page drew (the page's Y starts at its 40 top margin)
      _iCurrentPrintYPos = Math.Max(_iCurrentPrintYPos, 40) + currentYpos - 40

      bResult = True
    End If

    Return bResult
  End Function

  ''' <summary>
  ''' Draws text at x 40, y yposDraw, but only when the running absolute position yposCounter has
  ''' reached _iCurrentPrintYPos. Lines before that offset belong to pages already printed, so they
  ''' are skipped and return 0. yposCounter always grows by dropY, drawn or not. Example: offset 0,
  ''' yposCounter 40, dropY 16 draws the line and returns 16, leaving yposCounter at 56.
  ''' </summary>
  Private Function PrintText(ByVal text As String, _
                             ByVal fontsize As Integer, _
                             ByRef yposCounter As Integer, _
                             ByVal dropY As Integer, _
                             ByVal yposDraw As Integer, _
                             ByVal printer As Graphics) As Integer
    ' Sizes 14 and 16 are used as given. Any other value, including 12, gives Arial 10.
    Dim myfont As New Font("Arial", 10)
    Select Case fontsize
      Case 12
        myfont.Dispose()
        myfont = New Font("Arial", 10)
      Case 14
        myfont.Dispose()
        myfont = New Font("Arial", 14)
      Case 16
        myfont.Dispose()
        myfont = New Font("Arial", 16)
    End Select

    Dim iDropAmount As Integer = 0

    If yposCounter >= _iCurrentPrintYPos Then
      'only print the line if we are on a page we want to print
      printer.DrawString(text, myfont, Brushes.Black, 40, yposDraw)
      iDropAmount += dropY
    End If

    'increment the line counters which keeps track of the absolute and the current page number lines that are printed.
    yposCounter += dropY
    myfont.Dispose()

    Return iDropAmount
  End Function

  Private Sub FrmLogViewerMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Dim strArgs() As String
    ' The command line is expected to hold at least two "|"-separated parts: the language, then
    ' the log folder. Fewer parts throws during Load.
    strArgs = Command().Split("|")
    'set up the language for the log viewer window
    Dim strLanguage As String = strArgs(0)
    ' The same folder is handed to LogViewerServer so reads come from where this form was pointed.
    LogFilesLocation = strArgs(1)
    LogViewerServer.LogFileDirectory = LogFilesLocation

    'Set the language manager variable which is passed to the settings controls to the invoke label so that BeginInvoke
    'is called to set the language ensuring that the UI thread is used - ie avoiding 'cross threaded operation' errors
    InvokeLabel = Me.Label1
    ' The label is hidden, and Mono tells InvokeRequired from the control's own window handle, so it gets one here.
    Dim invokeLabelHandle As IntPtr = InvokeLabel.Handle
    ' Runs only after InvokeLabel is set, as the comment above requires.
    myLanguageResources.SystemSetLanguage(strLanguage, False)

    '----------------------------------------------------------------
    'Setting up the form title
    '----------------------------------------------------------------
    Me.Text = "Taltetra" & " - " & myLanguageResources.GetPhrase("Log Viewer", Nothing)
    '----------------------------------------------------------------

    'Set the tab strip images to nothing, as 8 will just inherit the steel blue images 
    tabViolations.Image = Nothing
    tabWindows.Image = Nothing
    tabWebsites.Image = Nothing
    tabApplications.Image = Nothing
    tabPrintouts.Image = Nothing
    tabDeletedFiles.Image = Nothing

    lblDescription.Text = myLanguageResources.GetPhrase("The Taltetra Logviewer gives you access to view what has been happening on " & _
                                                        "the computers in your network. Click the date to see captures for that " & _
                                                "day and expand each node to see more details.", Nothing)
    btnReport.Text = myLanguageResources.GetPhrase("Report", Nothing)
    btnPrint.Text = myLanguageResources.GetPhrase("Print", Nothing)
    btnExport.Text = myLanguageResources.GetPhrase("Export", Nothing)
    btnSearch.Text = myLanguageResources.GetPhrase("Search", Nothing)
    lblLogs.Text = myLanguageResources.GetPhrase("Logs", Nothing)

    tabViolations.Text = myLanguageResources.GetPhrase("Captures", Nothing)
    tabWindows.Text = myLanguageResources.GetPhrase("Window History", Nothing)
    tabApplications.Text = myLanguageResources.GetPhrase("Applications Used", Nothing)
    tabWebsites.Text = myLanguageResources.GetPhrase("Websites Used", Nothing)
    tabPrintouts.Text = myLanguageResources.GetPhrase("Printed Documents", Nothing)
    tabDeletedFiles.Text = myLanguageResources.GetPhrase("Deleted Files", Nothing)

    ' Only columns 0 to 7 get captions here, while the resize pass also reads column 8.
    tvViolations.Columns(0).Text = myLanguageResources.GetPhrase("Time", Nothing)
    tvViolations.Columns(1).Text = myLanguageResources.GetPhrase("User", Nothing)
    tvViolations.Columns(2).Text = myLanguageResources.GetPhrase("Computer", Nothing)
    tvViolations.Columns(3).Text = myLanguageResources.GetPhrase("Logon Time", Nothing)
    tvViolations.Columns(4).Text = myLanguageResources.GetPhrase("Capture", Nothing)
    tvViolations.Columns(5).Text = myLanguageResources.GetPhrase("Reason", Nothing)
    tvViolations.Columns(6).Text = myLanguageResources.GetPhrase("False Positive", Nothing)
    tvViolations.Columns(7).Text = myLanguageResources.GetPhrase("Notes", Nothing)

    tvWebsites.Columns(0).Text = myLanguageResources.GetPhrase("Time", Nothing)
    tvWebsites.Columns(1).Text = myLanguageResources.GetPhrase("Website", Nothing)

    tvWindows.Columns(0).Text = myLanguageResources.GetPhrase("Time", Nothing)
    tvWindows.Columns(1).Text = myLanguageResources.GetPhrase("Window Caption", Nothing)
    tvWindows.Columns(2).Text = myLanguageResources.GetPhrase("Time Open", Nothing)


    tvApplications.Columns(0).Text = myLanguageResources.GetPhrase("Time", Nothing)
    tvApplications.Columns(1).Text = myLanguageResources.GetPhrase("Path to Exe", Nothing)
    tvApplications.Columns(2).Text = myLanguageResources.GetPhrase("Time Open", Nothing)

    tvPrintouts.Columns(0).Text = myLanguageResources.GetPhrase("Time", Nothing)
    tvPrintouts.Columns(1).Text = myLanguageResources.GetPhrase("Username", Nothing)
    tvPrintouts.Columns(2).Text = myLanguageResources.GetPhrase("Printer", Nothing)
    tvPrintouts.Columns(3).Text = myLanguageResources.GetPhrase("Title", Nothing)
    tvPrintouts.Columns(4).Text = myLanguageResources.GetPhrase("Pages", Nothing)
    tvPrintouts.Columns(5).Text = myLanguageResources.GetPhrase("Copies", Nothing)

    tvDeletedFiles.Columns(0).Text = myLanguageResources.GetPhrase("Time", Nothing)
    tvDeletedFiles.Columns(1).Text = myLanguageResources.GetPhrase("Filename", Nothing)
  End Sub

#End Region


End Class
