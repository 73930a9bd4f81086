' Prints a landscape text report of logged activity from an XML string. PrintLogs and
' PrintViolations show a print dialog, parse the XML into the AdvTree fields and the date text,
' then call Print, which raises the matching PrintPage handler. Each handler lays out a header,
' counts and one line per tree node through PrintText, which tracks two positions: the logical
' position across the whole report and the physical one on the current page. NeedNewPage ends a
' page near its bottom and records in _iCurrentPrintYPos how far the report has got. The next
' PrintPage call then walks the report from the top but draws only lines past that point.
Imports System.Drawing.Printing
Imports log4net
Imports DevComponents.AdvTree
Imports System.Windows.Forms
Imports System.Drawing

Public Class PrintOperations

    ''' <summary>
    ''' The logger is named after PrintOperations, taken by reflection from the declaring type of
    ''' the running method.
    ''' </summary>
    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

#Region "Member Variables"

    ''' <summary>
    ''' WithEvents binds the Handles clauses below, so assigning a new PrintDocument in PrintLogs or
    ''' PrintViolations moves the PrintPage handler onto that new document.
    ''' </summary>
    Friend WithEvents PrintDocument_violations As System.Drawing.Printing.PrintDocument
    Friend WithEvents PrintDocument_entries As System.Drawing.Printing.PrintDocument

    ''' <summary>
    ''' Each tree holds one section of the report; it is filled from XML in PopulateLogData or
    ''' PrintViolations and read only by the PrintPage handlers, and the captures report uses just
    ''' tvPrintouts and tvViolations.
    ''' </summary>
    Private tvApplications As New AdvTree
    Private tvDeletedFiles As New AdvTree
    Private tvPrintouts As New AdvTree
    Private tvWebsites As New AdvTree
    Private tvWindows As New AdvTree
    Private tvViolations As New AdvTree
    Private tvAllData As New AdvTree

    ''' <summary>
    ''' PopulateLogData sets a flag to True when its section is present in the XML, and the entries
    ''' handler reads the flags to choose which counts and sections to print; nothing in this class
    ''' sets them back to False.
    ''' </summary>
    Private _bPrintApps As Boolean = False
    Private _bPrintDeletedFiles As Boolean = False
    Private _bPrintPrintedDocs As Boolean = False
    Private _bPrintURLs As Boolean = False
    Private _bPrintWindowCaps As Boolean = False
    Private _bPrintViolations As Boolean = False
    Private _bPrintTimeline As Boolean = False

    ''' <summary>
    ''' Raw text of the Date element, which both PrintPage handlers split on semicolons.
    ''' </summary>
    Private printDate As String
    ''' <summary>
    ''' Logical position already printed on earlier pages: PrintText draws only lines at or past it,
    ''' and NeedNewPage moves it on. Starting at 0, the first page draws everything until its
    ''' bottom; only NeedNewPage changes it.
    ''' </summary>
    Private _iCurrentPrintYPos As Integer = 0

#End Region

#Region "Log Printing"
    ''' <summary>
    ''' Prints the full log report. Nothing is parsed until the user confirms the dialog, so
    ''' cancelling prints nothing; parse and print errors are logged and swallowed, and the closing
    ''' call after the Try runs in every case.
    ''' </summary>
    Public Sub PrintLogs(ByVal logData As String)
        Log.Info("Entering PrintLogs")
        Try
            Me.PrintDocument_entries = New PrintDocument
            Using pd = New PrintDialog With {
                    .Document = Me.PrintDocument_entries,
                    .UseEXDialog = False,
                    .AllowSomePages = False,
                    .AllowCurrentPage = False,
                    .AllowSelection = False,
                    .AllowPrintToFile = True
                }

            ' Landscape changes the page bounds, whose height NeedNewPage uses for its page-end
            ' threshold.
            Me.PrintDocument_entries.DefaultPageSettings.Landscape = True
            Log.Info("showing dialog")
            If pd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Me.PopulateLogData(logData)

                ' Print raises PrintDocument_entries_PrintPage once per page for as long as the
                ' handler sets HasMorePages, reading the trees and flags just filled.
                Me.PrintDocument_entries.Print()
            End If
            End Using
        Catch ex As Exception
            Log.Error("Exception while printing Logs: " & ex.ToString())
        End Try
        thisParent.Close()
    End Sub

    ''' <summary>
    ''' Loads each optional section of the outer XML into its tree and sets its flag; a missing
    ''' section leaves its tree and flag as they were. Each section's InnerXml is loaded as its own
    ''' document, so it must have a single root element or LoadXml throws. Date is required: with
    ''' none, the indexer yields Nothing, reading InnerText throws, and PrintLogs catches it.
    ''' </summary>
    Private Sub PopulateLogData(ByVal logData As String)
        Log.Info("Parsing Outer XML")
        Dim outerEntries As New System.Xml.XmlDocument()
        outerEntries.LoadXml(logData)

        ' One document is reused for every section, and each LoadXml replaces its previous
        ' content.
        Dim entries As New System.Xml.XmlDocument()
        Dim nodes As System.Xml.XmlNodeList
        Log.Info("Populating Applications")
        ' GetElementsByTagName searches the whole document at any depth, so the first element with
        ' this name is used wherever it sits.
        nodes = outerEntries.GetElementsByTagName("Applications")
        If nodes.Count > 0 Then
            entries.LoadXml(nodes(0).InnerXml)
            Me.tvApplications.Load(entries)
            Me._bPrintApps = True
        End If

        Log.Info("Populating Deleted")
        nodes = outerEntries.GetElementsByTagName("Deleted")
        If nodes.Count > 0 Then
            entries.LoadXml(nodes(0).InnerXml)
            Me.tvDeletedFiles.Load(entries)
            Me._bPrintDeletedFiles = True
        End If

        Log.Info("Populating Printouts")
        nodes = outerEntries.GetElementsByTagName("Printouts")
        If nodes.Count > 0 Then
            entries.LoadXml(nodes(0).InnerXml)
            Me.tvPrintouts.Load(entries)
            Me._bPrintPrintedDocs = True
        End If

        Log.Info("Populating URLs")
        nodes = outerEntries.GetElementsByTagName("URLs")
        If nodes.Count > 0 Then
            entries.LoadXml(nodes(0).InnerXml)
            Me.tvWebsites.Load(entries)
            Me._bPrintURLs = True
        End If

        Log.Info("Populating Captions")
        nodes = outerEntries.GetElementsByTagName("Captions")
        If nodes.Count > 0 Then
            entries.LoadXml(nodes(0).InnerXml)
            Me.tvWindows.Load(entries)
            Me._bPrintWindowCaps = True
        End If

        Log.Info("Populating Violations")
        nodes = outerEntries.GetElementsByTagName("Violations")
        If nodes.Count > 0 Then
            entries.LoadXml(nodes(0).InnerXml)
            Me.tvViolations.Load(entries)
            Me._bPrintViolations = True
        End If

        Log.Info("Populating Timeline")
        nodes = outerEntries.GetElementsByTagName("Timeline")
        If nodes.Count > 0 Then
            entries.LoadXml(nodes(0).InnerXml)
            Me.tvAllData.Load(entries)
            Me._bPrintTimeline = True
        End If

        Log.Info("Populating Date")
        Me.printDate = outerEntries.GetElementsByTagName("Date")(0).InnerText

    End Sub


    ''' <summary>
    ''' Prints the captures report. Unlike PopulateLogData, this method requires Printouts,
    ''' Violations and Date. If any is absent the indexer yields Nothing and the property access
    ''' throws; the exception is logged and nothing is printed. No flags are set, since the captures
    ''' handler does not read them.
    ''' </summary>
    Public Sub PrintViolations(ByVal vioData As String)
        Log.Info("Entering PrintViolations")
        Try
            Log.Info("Setting up defaults")
            Me.PrintDocument_violations = New PrintDocument
            Using pd = New PrintDialog With {
                    .Document = Me.PrintDocument_violations,
                    .UseEXDialog = False,
                    .AllowSomePages = False,
                    .AllowCurrentPage = False,
                    .AllowSelection = False,
                    .AllowPrintToFile = True
                }
            Me.PrintDocument_violations.DefaultPageSettings.Landscape = True
            Log.Info("showing dialog")
            If pd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Log.Info("Parsing Outer XML")
                Dim outerEntries As New System.Xml.XmlDocument()
                outerEntries.LoadXml(vioData)

                Dim entries As New System.Xml.XmlDocument()
                Log.Info("Populating Printouts")
                entries.LoadXml(outerEntries.GetElementsByTagName("Printouts")(0).InnerXml)
                Me.tvPrintouts.Load(entries)

                Log.Info("Populating Violations")
                Dim violations As New System.Xml.XmlDocument()
                violations.LoadXml(outerEntries.GetElementsByTagName("Violations")(0).InnerXml)
                Me.tvViolations.Load(violations)

                Log.Info("Populating Date")
                Me.printDate = outerEntries.GetElementsByTagName("Date")(0).InnerText

                Log.Info("Printing")
                Me.PrintDocument_violations.Print()
            End If
            End Using
        Catch ex As Exception
            Log.Error("Exception while printing Violations: " & ex.ToString())
        End Try
        thisParent.Close()
    End Sub


    ''' <summary>
    ''' Draws the captures report: header, the first date field, two counts, then column headings
    ''' and one line per node, violations first and then printouts. The header lines do not check
    ''' for the page end; only the row loops call NeedNewPage and return, leaving HasMorePages set
    ''' so this handler runs again for the next page.
    ''' </summary>
    Private Sub PrintDocument_violations_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument_violations.PrintPage
        ' yPos is where this page draws next and restarts at the top margin of 40 on every page;
        ' iCount is the logical report position, which PrintText advances whether or not a line is
        ' drawn.
        Dim yPos As Integer = 40
        Dim iCount As Integer = 40
        yPos += Me.PrintText("*******************************************", 10, iCount, 16, yPos, e.Graphics)
        yPos += Me.PrintText("Taltetra Capture Log Report", 14, iCount, 24, yPos, e.Graphics)
        yPos += Me.PrintText("*******************************************", 10, iCount, 40, yPos, e.Graphics)

        ' RemoveEmptyEntries drops empty pieces, so "a;;b" gives two parts. Only the first is
        ' printed; a date string with no non-empty piece leaves parts empty, and parts(0) throws.
        Dim parts As String() = Me.printDate.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
        ' This local hides the field of the same name for the rest of the handler.
        Dim printDate As String = parts(0)
        yPos += Me.PrintText("Printed :        " & System.DateTime.Now.ToString(), 10, iCount, 20, yPos, e.Graphics)
        yPos += Me.PrintText("Date of log :    " & printDate, 10, iCount, 20, yPos, e.Graphics)
        yPos += Me.PrintText("*******************************************", 10, iCount, 40, yPos, e.Graphics)

        yPos += Me.PrintText(Me.tvViolations.Nodes.Count.ToString() & " captures logged", 10, iCount, 20, yPos, e.Graphics)
        yPos += Me.PrintText(Me.tvPrintouts.Nodes.Count.ToString() & " print outs logged", 10, iCount, 20, yPos, e.Graphics)
        ' An empty line still advances both positions by 20, leaving a blank gap.
        yPos += Me.PrintText("", 10, iCount, 20, yPos, e.Graphics)

        Dim sChr, sVal As String

        ' Builds a heading from the column texts, each followed by a slash, so columns Time and
        ' Type give "    Time/Type/".
        sChr = "    "
        For Each level As DevComponents.AdvTree.ColumnHeader In Me.tvViolations.Columns
            sChr &= level.Text & "/"
        Next
        yPos += Me.PrintText(sChr, 10, iCount, 20, yPos, e.Graphics)

        ' Each node becomes one line: every cell text is preceded by four spaces, with four more
        ' in front, so cells A and B print as eight spaces, A, four spaces, B.
        For Each nde As Node In Me.tvViolations.Nodes
            sVal = ""
            For Each col As Cell In nde.Cells
                sVal = sVal & "    " & col.Text
            Next
            yPos += Me.PrintText("    " & sVal, 10, iCount, 20, yPos, e.Graphics)
            ' Returning with HasMorePages set ends this page; the next run walks the report again
            ' from the start and skips what this page drew.
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If
        Next

        yPos += Me.PrintText("", 10, iCount, 20, yPos, e.Graphics)

        sChr = "    "
        For Each level As DevComponents.AdvTree.ColumnHeader In Me.tvPrintouts.Columns
            sChr &= level.Text & "/"
        Next
        yPos += Me.PrintText(sChr, 10, iCount, 20, yPos, e.Graphics)

        For Each nde As Node In Me.tvPrintouts.Nodes
            sVal = ""
            For Each col As Cell In nde.Cells
                sVal = sVal & "    " & col.Text
            Next
            yPos += Me.PrintText("    " & sVal, 10, iCount, 20, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' True once the page position is within 40 units of the page bottom. It then requests another
    ''' page and advances _iCurrentPrintYPos past the lines this page drew. Callers must stop drawing and
    ''' return at once.
    ''' </summary>
    Private Function NeedNewPage(ByVal currentYpos As Integer, ByRef printer As System.Drawing.Printing.PrintPageEventArgs) As Boolean
        Dim bResult As Boolean = False
        If currentYpos >= (printer.PageBounds.Height - 40) Then
            printer.HasMorePages = True
            ' Adds the height drawn on this page (currentYpos minus the 40 margin) to the mark.
            ' Math.Max lifts the first page's 0 to 40 because logical positions also start at 40.
            ' Example: page height 850 gives threshold 810; a first page ending at yPos 810 sets
            ' the mark to 40 + 770 = 810, and a second page ending at 810 sets it to 810 + 770 =
            ' 1580.
            Me._iCurrentPrintYPos = Math.Max(Me._iCurrentPrintYPos, 40) + currentYpos - 40
            bResult = True
        End If
        Return bResult
    End Function


    ''' <summary>
    ''' Draws one line at x 40 and yposDraw, but only when its logical position yposCounter has
    ''' reached _iCurrentPrintYPos, that is, when no earlier page printed it. It always advances
    ''' yposCounter by dropY and returns dropY if drawn or 0 if skipped. Example: with the mark at
    ''' 810, a line at logical 790 returns 0 and moves the counter to 810, so the next line is
    ''' drawn.
    ''' </summary>
    Private Function PrintText(ByVal text As String, ByVal fontsize As Integer, ByRef yposCounter As Integer, ByVal dropY As Integer, ByVal yposDraw As Integer, ByVal printer As Graphics) As Integer
        Dim stdFont As New Font("Arial", 10)
        ' Only 14 and 16 change the size; 10, 12 and any other value draw in Arial 10. The
        ' replaced Font and the final one are both disposed.
        Select Case fontsize
            Case 12
                stdFont.Dispose()
                stdFont = New Font("Arial", 10)
            Case 14
                stdFont.Dispose()
                stdFont = New Font("Arial", 14)
            Case 16
                stdFont.Dispose()
                stdFont = New Font("Arial", 16)
        End Select

        Dim y As Integer = 0
        If yposCounter >= Me._iCurrentPrintYPos Then
            printer.DrawString(text, stdFont, System.Drawing.Brushes.Black, 40, yposDraw)
            y += dropY
        End If
        yposCounter += dropY
        stdFont.Dispose()
        Return y
    End Function

    ''' <summary>
    ''' Draws the full log report: header, one labelled line per date pair, a count for each present
    ''' section, then each present section with its heading, column legend and one line per node.
    ''' Within the sections, every line except the window captions heading and legend is followed by
    ''' NeedNewPage, and the handler stops as soon as it asks for another page.
    ''' </summary>
    Private Sub PrintDocument_entries_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument_entries.PrintPage
        Dim yPos As Integer = 40
        Dim iCount As Integer = 40
        yPos += Me.PrintText("*******************************************", 10, iCount, 16, yPos, e.Graphics)
        yPos += Me.PrintText("Taltetra Active Log Report", 14, iCount, 24, yPos, e.Graphics)
        yPos += Me.PrintText("*******************************************", 10, iCount, 40, yPos, e.Graphics)

        Dim parts As String() = Me.printDate.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
        yPos += Me.PrintText("Printed :        " & System.DateTime.Now.ToString(), 10, iCount, 20, yPos, e.Graphics)
        ' Reads parts as label/value pairs; the loop stops at Length - 2, so a trailing unpaired
        ' part is ignored. Five parts print pairs 0/1 and 2/3 and drop part 4; a single part
        ' prints nothing.
        For iIndex As Integer = 0 To parts.Length - 2 Step 2
            Dim label As String = parts(iIndex)
            Dim labelValue As String = parts(iIndex + 1)
            ' Drops the first three and last four characters of the label, so a 10-character label
            ' keeps its characters at indexes 3 to 5; a label shorter than seven characters makes
            ' Substring throw.
            label = label.Substring(3)
            label = label.Substring(0, label.Length - 4)
            yPos += Me.PrintText(label & " :    " & labelValue, 10, iCount, 20, yPos, e.Graphics)
        Next
        yPos += Me.PrintText("*******************************************", 10, iCount, 40, yPos, e.Graphics)

        ' Each count line appears only when its section was present in the loaded XML; the counts
        ' follow a different order from the sections drawn below.
        If _bPrintWindowCaps Then
            yPos += Me.PrintText(Me.tvWindows.Nodes.Count.ToString() & " windows logged", 10, iCount, 20, yPos, e.Graphics)
        End If
        If _bPrintURLs Then
            yPos += Me.PrintText(Me.tvWebsites.Nodes.Count.ToString() & " websites logged", 10, iCount, 20, yPos, e.Graphics)
        End If
        If _bPrintDeletedFiles Then
            yPos += Me.PrintText(Me.tvDeletedFiles.Nodes.Count.ToString() & " deleted files logged", 10, iCount, 20, yPos, e.Graphics)
        End If
        If _bPrintPrintedDocs Then
            yPos += Me.PrintText(Me.tvPrintouts.Nodes.Count.ToString() & " printed docs logged", 10, iCount, 20, yPos, e.Graphics)
        End If
        If _bPrintApps Then
            yPos += Me.PrintText(Me.tvApplications.Nodes.Count.ToString() & " applications logged", 10, iCount, 20, yPos, e.Graphics)
        End If
        If _bPrintViolations Then
            yPos += Me.PrintText(Me.tvViolations.Nodes.Count.ToString() & " captures logged", 10, iCount, 20, yPos, e.Graphics)
        End If
        If _bPrintTimeline Then
            yPos += Me.PrintText(Me.tvAllData.Nodes.Count.ToString() & " timeline events logged", 10, iCount, 20, yPos, e.Graphics)
        End If

        ' A single-space line with a drop of 40 separates the counts from the first section.
        yPos += Me.PrintText(" ", 10, iCount, 40, yPos, e.Graphics)

        ' The heading and legend here are not followed by NeedNewPage; only the row loop checks
        ' for the page end.
        If _bPrintWindowCaps Then
            yPos += Me.PrintText("    Windows Captions Log", 14, iCount, 40, yPos, e.Graphics)
            yPos += Me.PrintText("    [Time / Window Caption / Handle / Open|Closed / Time Open]", 10, iCount, 20, yPos, e.Graphics)
            For Each nde As Node In Me.tvWindows.Nodes
                Dim sVal As String = ""
                For Each col As Cell In nde.Cells
                    sVal = sVal & "    " & col.Text
                Next

                yPos += Me.PrintText("    " & sVal, 10, iCount, 20, yPos, e.Graphics)
                If NeedNewPage(yPos, e) Then
                    Exit Sub
                End If
            Next
        End If

        If _bPrintURLs Then
            ' Each later section starts with a 40-unit gap, then its heading and legend, checking
            ' for the page end after each so a page can break between them.
            yPos += Me.PrintText(" ", 10, iCount, 40, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If

            yPos += Me.PrintText("    Website Log", 14, iCount, 40, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If
            yPos += Me.PrintText("    [Time Viewed / Address]", 10, iCount, 20, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If

            For Each nde As Node In Me.tvWebsites.Nodes
                Dim sVal As String = ""
                For Each col As Cell In nde.Cells
                    sVal = sVal & "    " & col.Text
                Next

                yPos += Me.PrintText("    " & sVal, 10, iCount, 20, yPos, e.Graphics)
                If NeedNewPage(yPos, e) Then
                    Exit Sub
                End If
            Next
        End If

        If _bPrintApps Then
            yPos += Me.PrintText(" ", 10, iCount, 40, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If

            yPos += Me.PrintText("    Application Log", 14, iCount, 40, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If
            yPos += Me.PrintText("    [Time Used / Program Name / Process Id / Open|Closed / Time Open]", 10, iCount, 20, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If

            For Each nde As Node In Me.tvApplications.Nodes
                Dim sVal As String = ""
                For Each col As Cell In nde.Cells
                    sVal = sVal & "    " & col.Text
                Next

                yPos += Me.PrintText("    " & sVal, 10, iCount, 20, yPos, e.Graphics)
                If NeedNewPage(yPos, e) Then
                    Exit Sub
                End If
            Next
        End If

        If _bPrintPrintedDocs Then
            yPos += Me.PrintText(" ", 10, iCount, 40, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If

            yPos += Me.PrintText("    Printed Documents Log", 14, iCount, 40, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If
            yPos += Me.PrintText("    [Time Printed / Printer Name / Document Name / Pages / Copies]", 10, iCount, 20, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If

            For Each nde As Node In Me.tvPrintouts.Nodes
                Dim sVal As String = ""
                For Each col As Cell In nde.Cells
                    sVal = sVal & "    " & col.Text
                Next

                yPos += Me.PrintText("    " & sVal, 10, iCount, 20, yPos, e.Graphics)
                If NeedNewPage(yPos, e) Then
                    Exit Sub
                End If
            Next
        End If

        If _bPrintDeletedFiles Then
            yPos += Me.PrintText(" ", 10, iCount, 40, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If

            yPos += Me.PrintText("    Deleted Files Log", 14, iCount, 40, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If
            yPos += Me.PrintText("    [Time Deleted / File Name]", 10, iCount, 20, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If

            For Each nde As Node In Me.tvDeletedFiles.Nodes
                Dim sVal As String = ""
                For Each col As Cell In nde.Cells
                    sVal = sVal & "    " & col.Text
                Next

                yPos += Me.PrintText("    " & sVal, 10, iCount, 20, yPos, e.Graphics)
                If NeedNewPage(yPos, e) Then
                    Exit Sub
                End If
            Next
        End If

        If _bPrintViolations Then
            yPos += Me.PrintText(" ", 10, iCount, 40, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If

            yPos += Me.PrintText("    Captures Log", 14, iCount, 40, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If
            yPos += Me.PrintText("    [Time / Type / Reason / Image]", 10, iCount, 20, yPos, e.Graphics)
            If NeedNewPage(yPos, e) Then
                Exit Sub
            End If

            For Each nde As Node In Me.tvViolations.Nodes
                Dim sVal As String = ""
                For Each col As Cell In nde.Cells
                    sVal = sVal & "    " & col.Text
                Next

                yPos += Me.PrintText("    " & sVal, 10, iCount, 20, yPos, e.Graphics)
                If NeedNewPage(yPos, e) Then
                    Exit Sub
                End If
            Next
        End If

        ' The nested Not checks have the same effect as the early returns above: once a page is
        ' requested, nothing more is drawn on this page.
        If _bPrintTimeline Then
            yPos += Me.PrintText(" ", 10, iCount, 40, yPos, e.Graphics)
            If Not NeedNewPage(yPos, e) Then
                yPos += Me.PrintText("    Timeline Log", 14, iCount, 40, yPos, e.Graphics)
                If Not NeedNewPage(yPos, e) Then
                    yPos += Me.PrintText("    [Type / Date / Time / Computer / User / Details]", 10, iCount, 20, yPos, e.Graphics)
                    If Not NeedNewPage(yPos, e) Then
                        For Each nde As Node In Me.tvAllData.Nodes
                            Dim sVal As String = ""
                            For Each col As Cell In nde.Cells
                                sVal = sVal & "    " & col.Text
                            Next

                            yPos += Me.PrintText("    " & sVal, 10, iCount, 20, yPos, e.Graphics)
                            If NeedNewPage(yPos, e) Then
                                Exit Sub
                            End If
                        Next
                    End If
                End If
            End If
        End If

    End Sub
#End Region

End Class
