' Turns the log views on the main form into output: a printed capture report, CSV files for a
' day's captures or for one user session, a screenshot viewer and a browser launch for logged
' sites. The export button reads the level of the node selected in tvDates and picks either the
' day export or the session export. Both exports build a list of lines from the tree views' column
' headers and cell texts, and write it only after the user picks a file. The print handler and the
' day export share the same header block, and both take the date from the first segment of the
' selected node's path. Pressing a column header in a log tree sorts that tree by the pressed
' column.
Imports System.IO
Imports System.Drawing.Printing
Imports DevComponents.AdvTree
Imports DevComponents.AdvTree.Display
Imports System.Data.OleDb
Imports LogViewerDll
Imports ApplicationDataDLL
Imports DevComponents.DotNetBar

Partial Public Class FrmLogViewerMain
    Inherits DevComponents.DotNetBar.Office2007Form


#Region "Definitions and delegates"


#End Region


    ''' <summary>
    ''' Draws the capture report onto the page: a banner, print time, log date and row counts, then
    ''' the captures and the printouts. Each table is a line of column titles followed by one line
    ''' per node. yPos starts 40 units down and every PrintText call adds its return value to it, so
    ''' each line lands below the previous one.
    ''' </summary>
    Private Sub PrintDocument_violations_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument_violations.PrintPage

        Dim yPos As Integer = 40
        Dim leftMargin As Integer = 40
        Dim sLine As String

        yPos = yPos + PrintText("*******************************************", 10, leftMargin, 16, yPos, e.Graphics)
        yPos = yPos + PrintText("Taltetra Capture Log Report", 14, leftMargin, 24, yPos, e.Graphics)
        yPos = yPos + PrintText("*******************************************", 10, leftMargin, 40, yPos, e.Graphics)

        ' FullPath is split on ';' with empty pieces dropped, and piece 0 is the date node's text,
        ' so this works for a date node or any node below it. With nothing selected, SelectedNode
        ' is Nothing and this line throws.
        Dim dateOfLog As String = tvDates.SelectedNode.FullPath.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)(0)

        yPos = yPos + PrintText("Printed :        " & Date.Now.ToString(), 10, leftMargin, 20, yPos, e.Graphics)
        yPos = yPos + PrintText("Date of log :    " & dateOfLog, 10, leftMargin, 20, yPos, e.Graphics)
        yPos = yPos + PrintText("*******************************************", 10, leftMargin, 40, yPos, e.Graphics)

        yPos = yPos + PrintText(tvViolations.Nodes.Count.ToString + " captures logged", 10, leftMargin, 20, yPos, e.Graphics)
        yPos = yPos + PrintText(tvPrintouts.Nodes.Count.ToString + " print outs logged", 10, leftMargin, 20, yPos, e.Graphics)


        ' An empty string is printed only to move yPos down by one blank line before the tables.
        yPos = yPos + PrintText("", 10, leftMargin, 20, yPos, e.Graphics)


        '---violations---
        sLine = "    "
        ' Column titles are joined with a trailing '/', so columns Time and Type give '
        ' Time/Type/'.
        Dim col As DevComponents.AdvTree.ColumnHeader
        For Each col In tvViolations.Columns

            sLine = sLine & col.Text & "/"

        Next
        yPos = yPos + PrintText(sLine, 10, leftMargin, 20, yPos, e.Graphics)
        Dim n As Node
        For Each n In tvViolations.Nodes
            sLine = ""

            ' Each cell gets four leading spaces and the whole row four more, so row text starts
            ' eight spaces in.
            For Each c As Cell In n.Cells
                sLine = sLine & "    " & c.Text
            Next
            yPos = yPos + PrintText("    " & sLine, 10, leftMargin, 20, yPos, e.Graphics)
            ' When NeedNewPage returns True the handler returns at once, and rows after this one
            ' are not drawn on this call.
            If NeedNewPage(yPos, e) = True Then
                Return
            End If

        Next


        '---printouts---
        yPos = yPos + PrintText("", 10, leftMargin, 20, yPos, e.Graphics)
        sLine = "    "

        For Each col In tvPrintouts.Columns

            sLine = sLine & col.Text & "/"

        Next
        yPos = yPos + PrintText(sLine, 10, leftMargin, 20, yPos, e.Graphics)

        For Each n In tvPrintouts.Nodes
            sLine = ""
            For Each c As Cell In n.Cells
                sLine = sLine & "    " & c.Text
            Next
            yPos = yPos + PrintText("    " & sLine, 10, leftMargin, 20, yPos, e.Graphics)

            If NeedNewPage(yPos, e) = True Then
                Return
            End If

        Next


    End Sub


    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        ' Any exception from either export, including a missing selection, is caught below and
        ' shown in a message.
        Try


            ' Level 0 is a date node and level 3 a logon time node (date;user;pc;logon). Levels 1
            ' and 2 only get the message.
            If tvDates.SelectedNode.Level = 0 Then
                'tvDates > violations
                ExportTodaysViolations()
            ElseIf tvDates.SelectedNode.Level = 3 Then
                'tvDates > user > pc > logon 
                ExportUserLogs()
            Else
                MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("In order to export a users session log you need to select a logon time", Nothing) & vbCrLf & vbCrLf & myLanguageResources.GetPhrase("To choose a logon time you must expand a user, then the computer they were using and choose a logon time", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("Export User Logs", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, True)
            End If
        Catch ex As Exception
            ' ex.Message is shown as it stands, so a failed file write and a missing selection
            ' both surface in this same box.
            MessageBoxEx.Show(Me, ex.Message, "Taltetra - " & myLanguageResources.GetPhrase("Export User Logs", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the day's capture report as CSV. It starts with the same banner and counts as the
    ''' printed report, then gives a header row and one row per node for captures. Two empty lines
    ''' follow, then the same layout for printouts. Nothing is written if the save dialog is
    ''' cancelled.
    ''' </summary>
    Private Sub ExportTodaysViolations()
        Dim sLines As New List(Of String)
        sLines.Add("*******************************************")
        sLines.Add("Taltetra Capture Log Report")
        sLines.Add("*******************************************")

        Dim dateOfLog As String = tvDates.SelectedNode.FullPath.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)(0)

        sLines.Add("Printed :        " & Date.Now.ToString())
        sLines.Add("Date of log :    " & dateOfLog)
        sLines.Add("*******************************************")

        sLines.Add(tvViolations.Nodes.Count.ToString + " captures logged")
        ' The vbCrLf inside this item, combined with the vbCrLf separator used at save time,
        ' leaves one empty line before the captures table.
        sLines.Add(tvPrintouts.Nodes.Count.ToString + " print outs logged" & vbCrLf)

        '---violations---
        Dim sLine As String = ""
        Dim col As DevComponents.AdvTree.ColumnHeader
        For Each col In tvViolations.Columns

            ' Header titles are written as they stand, without CsvField. Every row, header or
            ' data, ends with a comma, so a node with cells a and b gives 'a,b,'.
            sLine = sLine & col.Text & ","

        Next
        sLines.Add(sLine)
        Dim n As Node
        For Each n In tvViolations.Nodes
            sLine = ""
            For Each c As DevComponents.AdvTree.Cell In n.Cells
                sLine = sLine & CsvField(c.Text) & ","

            Next
            sLines.Add(sLine)

        Next

        ' Two empty items give two blank lines between the tables once the lines are joined.
        sLines.Add("")
        sLines.Add("")
        '---printouts---
        sLine = ""

        For Each col In tvPrintouts.Columns

            sLine = sLine & col.Text & ","

        Next
        sLines.Add(sLine)

        For Each n In tvPrintouts.Nodes
            sLine = ""
            For Each c As DevComponents.AdvTree.Cell In n.Cells
                sLine = sLine & CsvField(c.Text) & ","

            Next
            sLines.Add(sLine)

        Next

        SaveFileDialog1.Filter = "CSV comma seperated files (*.csv)|*.csv"
        ' Cancelling the dialog ends the export with no file written and no message.
        If SaveFileDialog1.ShowDialog() <> DialogResult.OK Then
            Return
        End If

        Dim fileName As String = SaveFileDialog1.FileName

        If fileName.Length > 0 Then

            ' Lines are joined with CRLF and no newline follows the last one; WriteAllText
            ' replaces any existing file of that name.
            File.WriteAllText(fileName, Join(sLines.ToArray(), vbCrLf))
            MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("Export was successful", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("Export User Logs", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    ''' <summary>
    ''' Builds the CSV for one logon session. It writes a banner, then the date, computer, user and
    ''' logon time from the selected node's path, then counts for all six trees. After that comes
    ''' one section for each tree whose _bPrint flag is True. The counts are written even for
    ''' sections that are left out.
    ''' </summary>
    Private Sub ExportUserLogs()
        Dim sLines As New List(Of String)
        sLines.Add("*******************************************")
        sLines.Add("Taltetra Active Log Report")
        sLines.Add("*******************************************")

        ' With the path date;user;pc;logon, piece 0 is the date, 1 the user, 2 the computer and 3
        ' the logon time. btnExport_Click calls this only at level 3, so all four pieces are
        ' present unless a node text is empty and dropped by RemoveEmptyEntries.
        Dim dateOfLog As String = tvDates.SelectedNode.FullPath.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)(0)
        Dim pc As String = tvDates.SelectedNode.FullPath.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)(2)
        Dim user As String = tvDates.SelectedNode.FullPath.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)(1)
        Dim dateOfUserLog As String = tvDates.SelectedNode.FullPath.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)(3)

        sLines.Add("Printed :        " & Date.Now.ToString())
        sLines.Add("Date of log :    " & dateOfLog)
        sLines.Add("Computer :       " & pc)
        sLines.Add("Username :       " & user)
        sLines.Add("Date of log :    " & dateOfUserLog)
        sLines.Add("*******************************************")

        sLines.Add(tvWindows.Nodes.Count.ToString() + " windows logged")
        sLines.Add(tvWebsites.Nodes.Count.ToString() + " websites logged")
        sLines.Add(tvApplications.Nodes.Count.ToString() + " applications logged")
        sLines.Add(tvPrintouts.Nodes.Count.ToString() + " printed docs logged")
        sLines.Add(tvDeletedFiles.Nodes.Count.ToString() + " deleted files logged")
        sLines.Add(tvViolations.Nodes.Count.ToString() + " captures logged")

        'window caption export
        If _bPrintWindowCaps = True Then
            ' The leading vbCrLf puts a blank line before each section title once the lines are
            ' joined.
            sLines.Add(vbCrLf & "---Window Captions Log---")
            ' Section headers are fixed text rather than the tree's column titles, so they line up
            ' with the data only while the tree keeps its cells in this order.
            sLines.Add("Time,Window Caption,Handle,Time Open")
            For Each n As Node In tvWindows.Nodes
                Dim sLine As String = ""
                For Each c As DevComponents.AdvTree.Cell In n.Cells
                    sLine = sLine & CsvField(c.Text) & ","

                Next
                sLines.Add(sLine)
            Next
        End If


        'websites 
        If _bPrintURLs = True Then
            sLines.Add(vbCrLf & "---Websites---")
            sLines.Add("Time Viewed,Address")
            For Each n As Node In tvWebsites.Nodes
                Dim sLine As String = ""
                For Each c As DevComponents.AdvTree.Cell In n.Cells
                    sLine = sLine & CsvField(c.Text) & ","

                Next
                sLines.Add(sLine)
            Next
        End If


        'applications
        If _bPrintApps = True Then
            sLines.Add(vbCrLf & "---Applications---")
            sLines.Add("Time Used,Program Name,Process Id,Time Open")
            For Each n As Node In tvApplications.Nodes
                Dim sLine As String = ""
                For Each c As DevComponents.AdvTree.Cell In n.Cells
                    sLine = sLine & CsvField(c.Text) & ","

                Next
                sLines.Add(sLine)
            Next
        End If


        'printed doc
        If _bPrintPrintedDocs = True Then
            sLines.Add(vbCrLf & "---Printed Documents---")
            sLines.Add("Time Printed,Printer Name,Document Name,Pages,Copies")
            For Each n As Node In tvPrintouts.Nodes
                Dim sLine As String = ""
                For Each c As DevComponents.AdvTree.Cell In n.Cells
                    sLine = sLine & CsvField(c.Text) & ","

                Next
                sLines.Add(sLine)
            Next
        End If


        'deleted files
        If _bPrintDeletedFiles = True Then
            sLines.Add(vbCrLf & "---Deleted Files Log---")
            sLines.Add("Time Deleted,File Name")
            For Each n As Node In tvDeletedFiles.Nodes
                Dim sLine As String = ""
                For Each c As DevComponents.AdvTree.Cell In n.Cells
                    sLine = sLine & CsvField(c.Text) & ","

                Next
                sLines.Add(sLine)
            Next
        End If


        'violations
        If _bPrintViolations = True Then
            sLines.Add(vbCrLf & "---Captures Log---")
            sLines.Add("Time,Type,Reason,Image")
            For Each n As Node In tvViolations.Nodes
                Dim sLine As String = ""
                For Each c As DevComponents.AdvTree.Cell In n.Cells
                    sLine = sLine & CsvField(c.Text) & ","

                Next
                sLines.Add(sLine)
            Next
        End If

        SaveFileDialog1.Filter = "CSV comma seperated files (*.csv)|*.csv"
        If SaveFileDialog1.ShowDialog() <> DialogResult.OK Then
            Return
        End If

        Dim fileName As String = SaveFileDialog1.FileName

        If fileName.Length > 0 Then

            File.WriteAllText(fileName, Join(sLines.ToArray(), vbCrLf))
            MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("Export was successful", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("Export User Logs", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub



    Private Sub btnViewImage_Click(sender As Object, e As EventArgs) Handles btnViewImage.Click
        Try
            ' Only a selection of more than one node is refused here. With none selected,
            ' SelectedNode below is Nothing, the exception lands in the empty Catch, and nothing
            ' is shown.
            If tvViolations.SelectedNodes.Count > 1 Then
                MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("In order to view a capture screenshot you must select one item only", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("View Capture Screenshot", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If


            ' Cells(8) of the selected capture holds the image file name looked up under
            ' LogFilesLocation\Images. An empty result means the file could not be read, and
            ' nothing is shown.
            Dim violationImage As String = SendViolationScreenShot(tvViolations.SelectedNode.Cells(8).Text)
            If violationImage.Length > 0 Then
                ' The file bytes arrive as a base64 string, and clsScreenshot turns them into the
                ' Image shown on the viewer form.
                Dim screenShot1 As System.Drawing.Image = clsScreenshot.Base64StringToScreenshot(violationImage)
                My.Forms.FrmLogViewerViolationImageForm.Show()
                My.Forms.FrmLogViewerViolationImageForm.PictureBox.SizeMode = PictureBoxSizeMode.StretchImage
                My.Forms.FrmLogViewerViolationImageForm.PictureBox.BackgroundImageLayout = ImageLayout.Stretch
                My.Forms.FrmLogViewerViolationImageForm.TheImage = screenShot1
                My.Forms.FrmLogViewerViolationImageForm.PictureBox.Image = screenShot1
                My.Forms.FrmLogViewerViolationImageForm.Show()
                My.Forms.FrmLogViewerViolationImageForm.BringToFront()
                ' Clearing the local variable only drops this reference; the form still holds the
                ' image through TheImage and its PictureBox.
                screenShot1 = Nothing
            End If
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Reads the named file from the Images folder under LogFilesLocation and returns its bytes as
    ''' base64. Any read failure, such as a missing file, an invalid name or denied access, is
    ''' caught and yields an empty string. btnViewImage_Click treats that empty string as nothing to
    ''' show.
    ''' </summary>
    Private Function SendViolationScreenShot(p_Data As String) As String
        Dim imageToReturn As String = ""

        Try
            '1 read the file from image folder
            Dim byteDataImage As Byte() = System.IO.File.ReadAllBytes(Path.Combine(LogFilesLocation, "Images", p_Data))
            '2 convert it to base64 string
            Dim base64SImage As String = System.Convert.ToBase64String(byteDataImage)
            If byteDataImage IsNot Nothing Then
                imageToReturn = base64SImage
            Else
                imageToReturn = ""
            End If
        Catch ex As Exception

        End Try

        Return imageToReturn
    End Function

    ''' <summary>
    ''' Opens the context menu at the pointer for any mouse button released over a node; e.X and e.Y
    ''' are taken relative to tvViolations.
    ''' </summary>
    Private Sub tvViolations_NodeMouseUp(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles tvViolations.NodeMouseUp
        ContextMenuStrip1.Show(tvViolations, e.X, e.Y)
    End Sub

    Public Enum EnumOperation
        GetLogDates
        ShowViolationSummary
        ShowAllUsersForDate
        ShowAllComputersForUserAndDate
        ShowAllLogonTimesForComputerUserAndDate
        ShowUserSummaryAndLogs
        DoSearch
        DoReport
    End Enum
    Private Delegate Sub UpdateLogDateUIDelegate(ByVal lstLogDates As List(Of String))

    Private Sub tvWindows_Click(sender As Object, e As EventArgs) Handles tvWindows.Click

    End Sub

    ''' <summary>
    ''' Sorts by the column whose header is pressed. Return stops at the first match, and a press
    ''' that matches no column does nothing. The handlers below repeat this for the other log trees.
    ''' </summary>
    Private Sub tvWindows_ColumnHeaderMouseDown(sender As Object, e As MouseEventArgs) Handles tvWindows.ColumnHeaderMouseDown
        For Each col As DevComponents.AdvTree.ColumnHeader In tvWindows.Columns
            If col.IsMouseDown = True Then
                col.Sort()
                Return
            End If

        Next
    End Sub

    Private Sub tvApplications_ColumnHeaderMouseDown(sender As Object, e As MouseEventArgs) Handles tvApplications.ColumnHeaderMouseDown

        For Each col As DevComponents.AdvTree.ColumnHeader In tvApplications.Columns
            If col.IsMouseDown = True Then
                col.Sort()
                Return
            End If

        Next
    End Sub

    Private Sub tvPrintouts_ColumnHeaderMouseDown(sender As Object, e As MouseEventArgs) Handles tvPrintouts.ColumnHeaderMouseDown
        For Each col As DevComponents.AdvTree.ColumnHeader In tvPrintouts.Columns
            If col.IsMouseDown = True Then
                col.Sort()
                Return
            End If

        Next
    End Sub

    Private Sub tvWebsites_ColumnHeaderMouseDown(sender As Object, e As MouseEventArgs) Handles tvWebsites.ColumnHeaderMouseDown
        For Each col As DevComponents.AdvTree.ColumnHeader In tvWebsites.Columns
            If col.IsMouseDown = True Then
                col.Sort()
                Return
            End If

        Next
    End Sub

    Private Sub tvDeletedFiles_ColumnHeaderMouseDown(sender As Object, e As MouseEventArgs) Handles tvDeletedFiles.ColumnHeaderMouseDown
        For Each col As DevComponents.AdvTree.ColumnHeader In tvDeletedFiles.Columns
            If col.IsMouseDown = True Then
                col.Sort()
                Return
            End If

        Next
    End Sub

    ''' <summary>
    ''' Opens the address in the second cell of the double-clicked node in the default browser.
    ''' GetWebsiteUri throws for anything that is not an http or https address, and the Catch turns
    ''' that into the message.
    ''' </summary>
    Private Sub tvWebsites_NodeDoubleClick(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles tvWebsites.NodeDoubleClick
        Try
            Dim viewSite As Process = New Process()
            viewSite.StartInfo.UseShellExecute = True
            viewSite.StartInfo.FileName = GetWebsiteUri(e.Node.Cells(1).Text).AbsoluteUri
            ' Mono's shell execute does not hand a web address to the desktop; its opener is started with it.
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                viewSite.StartInfo.Arguments = viewSite.StartInfo.FileName
                viewSite.StartInfo.FileName = "xdg-open"
            End If
            viewSite.Start()
            ' Dispose frees only the Process object; the launched browser keeps running.
            viewSite.Dispose()
        Catch ex As Exception
            MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("There was an error and Taltetra couldn't launch your default web browser", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("View Website", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, True)
        End Try
    End Sub

    Private Function GetWebsiteUri(p_Address As String) As Uri
        Dim address As String = If(p_Address, "").Trim()
        If address.IndexOf("://", StringComparison.Ordinal) < 0 Then
            address = "http://" & address
        End If
        Dim siteUri As Uri = Nothing
        If Not Uri.TryCreate(address, UriKind.Absolute, siteUri) OrElse
           (siteUri.Scheme <> Uri.UriSchemeHttp AndAlso siteUri.Scheme <> Uri.UriSchemeHttps) Then
            Throw New ArgumentException("The logged address is not a web address.", "p_Address")
        End If
        Return siteUri
    End Function

End Class
