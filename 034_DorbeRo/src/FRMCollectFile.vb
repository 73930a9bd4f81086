Option Explicit On
Imports log4net

Imports System.Windows.Forms
Imports System.IO
Imports System.Drawing
Imports System.Collections.Generic
Imports Ionic.Zip
Imports DevComponents.DotNetBar
Imports TaltetraCommon.clsCreateProcess
Imports FileTransferServer
Imports TaltetraFT


Imports Taltetra.Core
Imports Newtonsoft.Json
Imports TaltetraCommon

Partial Public Class frmCollectFile
    ''' <summary>
    ''' Matches SendFileComplete's signature so that a completion raised off the UI thread can be
    ''' posted back to the form through BeginInvoke.
    ''' </summary>
    Private Delegate Sub SendFileCompleteDelegate(filename As String)
    ''' <summary>
    ''' Receiving server, created on the first collect click and then reused; each later click stops
    ''' it before reconfiguring it, and FormClosing stops it when the form goes.
    ''' </summary>
    Dim m_FileSvr As FileTransferServer.Server
    ''' <summary>
    ''' Both locations get a dated default in Load and are copied into TextBoxX1 and TextBoxX2; the
    ''' handlers read the text boxes, not these fields.
    ''' </summary>
    Dim m_DownloadsLocation As String = "" 'member
    Dim m_DownloadsLocationOther As String = "" 'member
    Dim m_NumOfClients As Integer = NumOfClients

    Public Sub New()

        ' This call is required by the designer.
        Font = System.Drawing.SystemFonts.MessageBoxFont 'use this font for the default instance of this form, see http://support.microsoft.com/kb/328589 for more info.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Me.FormClosed, AddressOf frmCollectFile_FormClosed
        AddHandler Me.FormClosing, AddressOf FRMCollectFile_FormClosing
    End Sub

    ''' <summary>
    ''' Sets up the server to receive and sends its port over the named pipe, then fills the
    ''' feedback tree with one grey node per ticked user. If the pipe send fails or no users come
    ''' back, the server is stopped again and the button stays usable.
    ''' </summary>
    Private Sub BTNCollect_Click(sender As System.Object, e As System.EventArgs) Handles BTNCollect.Click
        Try

            ' The chosen folder is created up front so the server has somewhere to write;
            ' CreateDirectory does nothing when the folder already exists.
            If CheckBoxX1.Checked = True Then
                If Not IO.File.Exists(TextBoxX1.Text) Then
                    IO.Directory.CreateDirectory(TextBoxX1.Text)
                End If
            Else
                If Not IO.File.Exists(TextBoxX2.Text) Then
                    IO.Directory.CreateDirectory(TextBoxX2.Text)
                End If
            End If

            ' An existing server is stopped before its port and folder change, so a listener from
            ' the previous request does not run on.
            If Not m_FileSvr Is Nothing Then
                m_FileSvr.Stop()
            Else
                m_FileSvr = New FileTransferServer.Server
            End If

            ' Both counters restart at zero for each request; SendFileComplete compares them to
            ' decide when to re-enable the button.
            m_FileSvr.NumClientsDone = 0
            m_FileSvr.NumClientsTotal = 0

            m_FileSvr.Direction = FileTransferDll.FileDirection.RECV
            ' The port comes from GetSparePort with 30020 passed in, and whatever it returns is
            ' the number sent in the pipe message below.
            m_FileSvr.Port = GetSparePort(30020)
            m_FileSvr.FileName = ""
            Dim downloadspath As String = ""
            ' RecvFolder must end in a separator: "D:\Files" becomes "D:\Files\", while
            ' "D:\Files\" is kept as is. An empty path makes Substring throw, which lands in the
            ' error message box.
            If CheckBoxX1.Checked = True Then
                downloadspath = TextBoxX1.Text

                'set the file path
                If downloadspath.Substring(downloadspath.Length - 1, 1) <> IO.Path.DirectorySeparatorChar Then
                    m_FileSvr.RecvFolder = downloadspath & IO.Path.DirectorySeparatorChar
                Else
                    m_FileSvr.RecvFolder = downloadspath
                End If
            Else
                downloadspath = TextBoxX2.Text

                'set the file path
                If downloadspath.Substring(downloadspath.Length - 1, 1) <> IO.Path.DirectorySeparatorChar Then
                    m_FileSvr.RecvFolder = downloadspath & IO.Path.DirectorySeparatorChar
                Else
                    m_FileSvr.RecvFolder = downloadspath
                End If

            End If

            m_FileSvr.TheStatusDelegate = Nothing
            m_FileSvr.TheProgressDelegate = Nothing
            ' The delegate is only created when none is attached; the stop paths below and in
            ' FormClosing set it back to Nothing, so each new request attaches it again.
            If m_FileSvr.TheFileCompleteDelegate Is Nothing Then
                m_FileSvr.TheFileCompleteDelegate = New FileTransferServer.FileCompleteDelegate(AddressOf SendFileComplete)
            End If
            m_FileSvr.Listen("TaltetraFileTransfer")

            Dim msg_website As String
            Dim strmsgPipe As String

            'send pipe to nps with the port
            msg_website = "COLLECTFILE" & Chr(2) & "ASK" & Chr(1) & CStr(m_FileSvr.Port)
            ' The message is the command, Chr(2), "ASK", Chr(1), then the port, with the control
            ' characters separating the fields.
            strmsgPipe = myNamedPipe.SendMessageToPipeServer("IMPERONPC" & GetSessionIdOfApplication(), msg_website, True)

            'only allow another request to be sent if the current request has actually been sent to the NPS
            Dim enableCollectButton As Boolean = True
            ' Only a reply other than the text "False" counts as delivered; only then is the pipe
            ' asked for the ticked users as a comma-separated list.
            If Not strmsgPipe = Boolean.FalseString Then

                'get a list of ticked users
                Dim listOfTickedUsersAsCsv As String = myNamedPipe.SendMessageToPipeServer("IMPERONPC" & GetSessionIdOfApplication(), "GETTICKEDUSERS", True)
                ' An empty list leaves enableCollectButton True, so the request is undone below
                ' just as if the pipe send had failed.
                If Not String.IsNullOrEmpty(listOfTickedUsersAsCsv) Then
                    enableCollectButton = False
                    BTNCollect.Enabled = False 'disable the collect button to stop user from re-submitting the ask to collect
                    ClientFeedback.Nodes.Clear()
                    ' Each name becomes a node whose second cell holds a status dot: grey while
                    ' waiting, then green or orange from SendFileComplete, which matches nodes by
                    ' exact text. Split keeps any spaces that sit around the commas.
                    Dim ticked_users() As String = listOfTickedUsersAsCsv.Split(",")
                    For Each tickeduser In ticked_users
                        Dim node_user As New DevComponents.AdvTree.Node(tickeduser)
                        Dim newcellGrey = New DevComponents.AdvTree.Cell
                        newcellGrey.Images.Image = My.Resources.greydot
                        node_user.Cells.Add(newcellGrey)
                        ClientFeedback.Nodes.Add(node_user)
                    Next
                    ' Load hides the tree, so the hint text and the 120-pixel widening happen only
                    ' on the first successful request for this form instance.
                    If ClientFeedback.Visible = False Then
                        lblDescription.Text += Environment.NewLine & LanguageResources.GetPhrase("Please double click a username to display that downloaded file.", Nothing)
                        'make wider
                        Me.Width = Me.Width + 120
                        ClientFeedback.Visible = True
                    End If

                End If
            End If

            ' Reached when nothing is waiting for files: the listener is stopped and its
            ' completion callback detached, so no late completion changes the tree.
            If enableCollectButton Then
                'they can click again
                BTNCollect.Enabled = True
                'tidy up after this sendfiles request
                m_FileSvr.TheFileCompleteDelegate = Nothing
                m_FileSvr.Stop()
            End If

        Catch ex As Exception
            ' ex.ToString puts the full exception, stack trace included, into the message.
            MessageBoxEx.Show(Me, "The files could not be received, reason: " & ex.ToString, "Taltetra - Collect Files",
            MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, True)
        End Try
    End Sub

    Private Sub FRMCollectFile_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Try

            'Get the desired tint color.
            ' Configure the manager to use this color
            StyleManager1.ManagerColorTint = ColorTintOfUI
            ' Set the form icon

            Dim bmp As Bitmap = My.Resources.action_collect_file
            scaleIcon(bmp, 0.5, Me.Icon)
            Me.Icon = IconFromBitmap(My.Resources.send_file)

            MessageBoxEx.EnableGlass = False

            'Set the event handler that will provide localized strings
            AddHandler LocalizationKeys.LocalizeString, AddressOf LanguageResources.LocalizeMessageBoxString


            ' The My Documents path, with any trailing backslash trimmed, becomes
            ' "<Documents>\TaltetraDownloads\yyyy-MM-dd", so each day's collections go to a new
            ' folder.
            m_DownloadsLocation = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            If m_DownloadsLocation.Substring(m_DownloadsLocation.Length - 1, 1) = "\" Then
                m_DownloadsLocation = m_DownloadsLocation.Substring(0, m_DownloadsLocation.Length - 1)
            End If
            m_DownloadsLocation = IO.Path.Combine(m_DownloadsLocation, "TaltetraDownloads", Now.ToString("yyyy-MM-dd"))
            ' Home drive and path are joined as text and doubled backslashes are collapsed: "H:"
            ' plus "\" plus "\TaltetraDownloads\..." gives "H:\\TaltetraDownloads\...", which
            ' becomes "H:\TaltetraDownloads\...".
            m_DownloadsLocationOther = (Environment.GetEnvironmentVariable("HOMEDRIVE") & Environment.GetEnvironmentVariable("HOMEPATH") & "\TaltetraDownloads\" & Now.ToString("yyyy-MM-dd")).Replace("\\", "\")
            TextBoxX1.Text = m_DownloadsLocation
            TextBoxX2.Text = m_DownloadsLocationOther

            'translate the text on screen
            Me.Text = "Taltetra Console - " & LanguageResources.GetPhrase("Collect Files", Nothing)
            lblDescription.Text = LanguageResources.GetPhrase("Collected files can be found in your My Documents area under the folder 'TaltetraDownloads'. Collected files will be in date order.", Nothing)

            BTNCollect.Text = LanguageResources.GetPhrase("Ask For Files", Nothing)
            btnViewDownloadsFolder.Text = LanguageResources.GetPhrase("View Files", Nothing)
            lblDownloadLocation.Text = LanguageResources.GetPhrase("Save collected files to:", Nothing)
            CheckBoxX1.Text = LanguageResources.GetPhrase("My Documents' area", Nothing)
            CheckBoxX2.Text = LanguageResources.GetPhrase("Your home drive or other location", Nothing)
            ButtonX1.Text = LanguageResources.GetPhrase("Browse", Nothing)

            ' Kept hidden until a request succeeds; BTNCollect_Click then shows it and widens the
            ' form.
            ClientFeedback.Visible = False


        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnViewDownloadsFolder_Click(sender As System.Object, e As System.EventArgs) Handles btnViewDownloadsFolder.Click
        Dim downloadspath As String = ""
        'check the folder exists
        Try


            ' Failures while creating the folder are ignored, and explorer is still started with
            ' whatever path was picked, which may be empty.
            If CheckBoxX1.Checked = True Then
                If Not IO.File.Exists(TextBoxX1.Text) Then
                    IO.Directory.CreateDirectory(TextBoxX1.Text)
                End If
                downloadspath = TextBoxX1.Text
            Else
                If Not IO.File.Exists(TextBoxX2.Text) Then
                    IO.Directory.CreateDirectory(TextBoxX2.Text)
                End If
                downloadspath = TextBoxX2.Text
            End If

        Catch ex As Exception
        End Try

        Try
            ' Shell starts explorer without waiting for it; the path is wrapped in quotes so that
            ' spaces in it survive.
            Shell("explorer.exe /n,""" & downloadspath & """", AppWinStyle.NormalFocus, False)
        Catch ex As Exception
            MessageBoxEx.Show(Me, LanguageResources.GetPhrase("The downloads folder could not be accessed", Nothing), "Taltetra Console -" & LanguageResources.GetPhrase("View Downloads Folder", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Called through the server's file-complete delegate. The text before the first "-" of the
    ''' file name picks the tree node; e.g. "D:\Coll\jsmith - notes.zip" gives user "jsmith" and, at
    ''' 14:05, extraction into "D:\Coll\jsmith-1405".
    ''' </summary>
    Private Sub SendFileComplete(filename As String)
        ' The server may call from another thread; BeginInvoke re-runs this method on the UI
        ' thread and the current call returns at once.
        If InvokeRequired Then
            BeginInvoke(New SendFileCompleteDelegate(AddressOf SendFileComplete), filename)
            Exit Sub
        End If

        ' The counters are read before this file is handled; the button is re-enabled only when
        ' the two are equal.
        Dim nTotal As Integer = m_FileSvr.NumClientsTotal
        Dim nCompleted As Integer = m_FileSvr.NumClientsDone

        'Windows username
        Dim baseName As String = ""
        Dim dir As String = ""
        Dim newDirectoryName As String = ""
        Dim fullPathNewName As String = ""
        'work out which user  
        If Not String.IsNullOrEmpty(filename) Then
            baseName = System.IO.Path.GetFileName(filename)
            ' A name with no "-" skips all per-user handling; only the refresh and the button
            ' check below still run.
            Dim index As Integer = baseName.IndexOf("-")
            If index <> -1 Then
                Dim usrName As String = baseName.Substring(0, index).Trim
                Dim datenow As DateTime = DateTime.Now
                'create sub directory names in the download directory
                newDirectoryName = System.IO.Path.DirectorySeparatorChar & usrName & "-" & datenow.ToString("HHmm")
                fullPathNewName = IO.Path.GetDirectoryName(filename) & newDirectoryName
                Dim isCancelPacket As Boolean = False
                ' A file ending in the cancel name is deleted, and its user later gets an orange
                ' dot and an empty Tag.
                If filename.EndsWith(clsFileRunner.cancelName) Then
                    isCancelPacket = True
                    If IO.File.Exists(filename) Then
                        IO.File.Delete(filename)
                    End If
                ElseIf filename.EndsWith(clsFileRunner.zipFileExtention) Then

                    ' Extraction is tried up to three times: a failure is logged and the loop goes
                    ' round again, while success leaves through Exit While.
                    Dim ntries As Integer = 0
                    While ntries < 3
                        ntries += 1
                        Try
                            Using zip As ZipFile = New ZipFile(filename)
                                zip.ExtractAll(fullPathNewName, ExtractExistingFileAction.OverwriteSilently)
                                zip.Dispose()
                            End Using
                            System.IO.File.Delete(filename)
                            ' On success the Tag becomes the relative folder, such as
                            ' "\jsmith-1405", which NodeDoubleClick appends to the chosen
                            ' downloads path.
                            filename = newDirectoryName
                        Catch ex As Exception
                            clsUtils.LogToFile("exception unzipping file=" & ex.ToString, "C:\TaltetraCriticalErrors.txt")
                            Continue While
                        End Try

                        Exit While
                    End While
                    ' After three failures the Tag names the zip itself, e.g. "\jsmith -
                    ' notes.zip".
                    If filename <> newDirectoryName Then
                        filename = System.IO.Path.DirectorySeparatorChar & baseName
                    End If
                End If

                'Now update the ListView with the file that was received.
                For Each nduser As DevComponents.AdvTree.Node In ClientFeedback.Nodes
                    ' Only the first node whose text equals the user name is updated; a user with
                    ' no matching node changes nothing in the tree.
                    If nduser.Text = usrName Then
                        If isCancelPacket Then
                            nduser.Tag = ""
                            nduser.Cells(1).Images.Image = My.Resources.orangedot
                        Else
                            ' For a file that is neither a cancel packet nor a zip, the Tag gets
                            ' the filename exactly as it was passed in.
                            nduser.Tag = filename
                            nduser.Cells(1).Images.Image = My.Resources.greendot
                        End If

                        Exit For
                    End If
                Next
            End If
        End If

        ClientFeedback.Refresh()

        ' E.g. with 3 of 3 clients done the button comes back on, and with 1 of 3 it stays off.
        If nTotal = nCompleted Then
            If Not BTNCollect.Enabled Then
                BTNCollect.Enabled = True
            End If
        Else
            If BTNCollect.Enabled Then
                BTNCollect.Enabled = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Opens explorer on the chosen downloads folder plus the node's Tag; an empty Tag, from a
    ''' cancel or a user still waiting, opens the folder itself.
    ''' </summary>
    Private Sub ClientFeedback_NodeDoubleClick(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles ClientFeedback.NodeDoubleClick
        'show the directory for this client just double clicked
        Dim downloadspath As String = ""
        'check the folder exists
        Try


            If CheckBoxX1.Checked = True Then
                If Not IO.File.Exists(TextBoxX1.Text) Then
                    IO.Directory.CreateDirectory(TextBoxX1.Text)
                End If
                downloadspath = TextBoxX1.Text
            Else
                If Not IO.File.Exists(TextBoxX2.Text) Then
                    IO.Directory.CreateDirectory(TextBoxX2.Text)
                End If
                downloadspath = TextBoxX2.Text
            End If

            downloadspath += e.Node.Tag
            Shell("explorer.exe /n,""" & downloadspath & """", AppWinStyle.NormalFocus, False)

        Catch ex As Exception
            MessageBoxEx.Show(Me, LanguageResources.GetPhrase("The downloads folder could not be accessed", Nothing), "Taltetra Console -" & LanguageResources.GetPhrase("View Downloads Folder", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Checking or clearing the first box sets the second to the opposite. Browse is enabled only
    ''' while the first box is off, since Browse fills only TextBoxX2.
    ''' </summary>
    Private Sub CheckBoxX1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxX1.CheckedChanged
        TextBoxX1.Enabled = CheckBoxX1.Checked
        CheckBoxX2.Checked = Not CheckBoxX1.Checked
        ButtonX1.Enabled = Not CheckBoxX1.Checked
    End Sub

    Private Sub CheckBoxX2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxX2.CheckedChanged
        TextBoxX2.Enabled = CheckBoxX2.Checked
    End Sub

    Private Sub FolderBrowserDialog1_HelpRequest(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FolderBrowserDialog1.HelpRequest

    End Sub

    ''' <summary>
    ''' The delegate is detached before Stop so that no completions reach the form once it is
    ''' closing.
    ''' </summary>
    Private Sub FRMCollectFile_FormClosing(sender As Object, e As FormClosingEventArgs)
        'stop receiving files when the form goes
        If m_FileSvr IsNot Nothing Then
            m_FileSvr.TheFileCompleteDelegate = Nothing
            m_FileSvr.Stop()
        End If
    End Sub

    Private Sub frmCollectFile_FormClosed(sender As Object, e As FormClosedEventArgs)
        ' Pairs with the AddHandler in Load, so repeated openings of the form do not pile up
        ' handlers on the shared event.
        RemoveHandler LocalizationKeys.LocalizeString, AddressOf LanguageResources.LocalizeMessageBoxString
    End Sub

    Private Sub ButtonX1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonX1.Click
        'get the folder they want to save files to
        Try
            ' A dialog that returns an empty SelectedPath leaves the current TextBoxX2 value
            ' unchanged.
            FolderBrowserDialog1.ShowDialog()
            If FolderBrowserDialog1.SelectedPath.Length > 0 Then
                TextBoxX2.Text = FolderBrowserDialog1.SelectedPath
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
