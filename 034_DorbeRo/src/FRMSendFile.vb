' Lets the user pick files and folders, packs them into one temporary zip archive, uploads it to a
' transfer server and then sends a SENDFILE command with the chosen save, run and credential
' options through the named pipe. A click on Send builds the option string and hands it, with the
' selection, to zipupFilesAndSend on a pool thread. That method zips the items, asks the pipe
' server for an upload address and starts a FileTransferClient.Client, whose progress and
' completion callbacks come back to SendFileProgress and FileComplete. The archive path and the
' pending command are kept in fields from the start of the upload until FileComplete sends the
' command and deletes the archive. When fileChooser is set, the form only collects a selection and
' closes with OK.
Imports Ionic.Zip
Imports System.IO
Imports System.Threading
Imports FileTransferServer
Imports FileTransferClient
Imports System.DirectoryServices.AccountManagement
Imports System.Text

Public Class FRMSendFile
    Inherits DevComponents.DotNetBar.Office2007Form

    ''' <summary>
    ''' Upload client for the current send, created anew by zipupFilesAndSend for each archive and
    ''' cleaned up when the form closes.
    ''' </summary>
    Private m_FileSender As FileTransferClient.Client
    Private m_LocalFileSender As FileTransferServer.Server
    ''' <summary>
    ''' Delivery command built before the upload starts; it is only sent from FileComplete once the
    ''' upload has finished.
    ''' </summary>
    Private m_sendFileCommand As String
    ''' <summary>
    ''' Path of the temporary archive, shared by the worker thread, FileComplete and the failure
    ''' branches that delete it.
    ''' </summary>
    Private m_tempFileName As String
    ''' <summary>
    ''' Set before the form is shown to switch it to selection-only mode; Load, Shown and
    ''' btnChooserSelect_Click all branch on it.
    ''' </summary>
    Public fileChooser As Boolean = False
    Public chooserText As String = String.Empty

    Public Sub New()

        ' Assigned before InitializeComponent so the designer-created controls start out with the
        ' system message-box font.
        Font = SystemFonts.MessageBoxFont

        ' This call is required by the designer.
        InitializeComponent()

        ' Wired here rather than with Handles; the handler undoes the shared localization
        ' subscription made in Load.
        AddHandler Me.FormClosed, AddressOf FRMSendFile_FormClosed

    End Sub

    'These two events are accessed very often from a different thread to update the ui, so we will invoke them when needed
    Private Delegate Sub SendFileProgressDelegate(ByVal BytesSent As Long, ByVal BytesTotal As Long)
    ''' <summary>
    ''' Called from the upload client's thread. Example: 512 of 2048 bytes gives 0.25 * 100 = 25,
    ''' shown as "Sending: 25%".
    ''' </summary>
    Private Sub SendFileProgress(ByVal BytesSent As Long, ByVal BytesTotal As Long)
        Dim BytesDone As Long = CLng((BytesSent / BytesTotal) * 100)
        updateProgress(BytesDone, LanguageResources.GetPhrase("Sending: "))
    End Sub

    Private Delegate Sub delLong(ByVal lng As Long, ByVal prefix As String)
    ''' <summary>
    ''' Shared by the zipping and upload stages, which pass different prefixes. BeginInvoke posts
    ''' the call to the UI thread and returns at once, so the calling thread never waits for the bar
    ''' to repaint.
    ''' </summary>
    Private Sub updateProgress(ByVal curPercent As Long, ByVal prefix As String)
        If Me.lblSendOptions.InvokeRequired Then
            Me.lblSendOptions.BeginInvoke(New delLong(AddressOf updateProgress), curPercent, prefix)
            Exit Sub
        End If

        ' Any exception raised while setting the bar, such as a value outside 0 to 100, is
        ' ignored.
        Try
            PBSend.Maximum = 100
            PBSend.Text = prefix & curPercent & "%"
            PBSend.Value = CInt(curPercent)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs through the client's completion delegate once the archive is fully uploaded. The order
    ''' matters: the delivery command must reach the pipe server before the local archive is deleted
    ''' and Send is enabled again.
    ''' </summary>
    Private Sub FileComplete(ByVal filename As String)

        updateProgress(100, LanguageResources.GetPhrase("Sending: "))


        myNamedPipe.SendMessageToPipeServer("IMPERONPC" & TaltetraCommon.clsCreateProcess.GetSessionIdOfApplication(), m_sendFileCommand, True)
        File.Delete(m_tempFileName)
        setBtnSendEnabled(True)

    End Sub

    ''' <summary>
    ''' Exceptions are swallowed so that closing the form is never blocked. The reference is cleared
    ''' after the file is deleted.
    ''' </summary>
    Private Sub FRMSendFile_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        'Cleanup the client when the form closes

        Try
            If (m_FileSender IsNot Nothing) Then
                m_FileSender.Cleanup()
                File.Delete(m_FileSender.FileName) 'the client should delete it but just in case
                m_FileSender = Nothing
            End If
        Catch ex As Exception

        End Try
      
    End Sub

    Private Sub FRMSendFile_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        ' Pairs with the AddHandler in Load. Without this line, every opening of the form would
        ' add another subscription to the shared event.
        RemoveHandler DevComponents.DotNetBar.LocalizationKeys.LocalizeString, AddressOf LanguageResources.LocalizeMessageBoxString
    End Sub

    ''' <summary>
    ''' Chooses one of three layouts: chooser mode, the install panel (Panel2) in MACInstallMode, or
    ''' the normal send options (Panel1). Any exception is swallowed, so a failure leaves the form
    ''' partly set up.
    ''' </summary>
    Private Sub FRMSendFile_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            StyleManager1.ManagerColorTint = ColorTintOfUI

            Panel1.Visible = False
            Panel2.Visible = False


            Me.Text = "Taltetra - " & LanguageResources.GetPhrase("Send File(s)")

            If fileChooser Then
                FileFolderBrowser1.Visible = True
                btnChooserSelect.Visible = True

                lblDescription.Text = chooserText

                ' Anchored only top-left while the form is resized to its minimum, so the browser
                ' keeps the size set next instead of stretching with the form.
                FileFolderBrowser1.Anchor = AnchorStyles.Top Or AnchorStyles.Left

                Me.MinimumSize = New System.Drawing.Size(370, 485)

                FileFolderBrowser1.Size = New System.Drawing.Size(333, 307)
                Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
                btnChooserSelect.Location = New System.Drawing.Point(250, 425)
            Else
                Me.MinimumSize = New System.Drawing.Size(807, 507)
                lblSendProgress.Text = LanguageResources.GetPhrase("Send Progress:")

                If MACInstallMode Then
                    Panel2.Visible = True
                    Me.Text = "Taltetra Console - " & LanguageResources.GetPhrase("Install Apple MAC Software")
                    PictureBox1.Image = My.Resources.admin_deploy_MAC_software
                    lblDescription.Text = LanguageResources.GetPhrase("This feature allows you to install Apple MAC software")

                    LabelX1.Text = LanguageResources.GetPhrase("Install MAC Software")
                    LabelX2.Text = LanguageResources.GetPhrase("Choose the installer file you wish to install to your Apple MAC computers and press Send.") & vbNewLine & vbNewLine & _
                               LanguageResources.GetPhrase("We accept the following file types:") & vbNewLine & vbNewLine & _
                               LanguageResources.GetPhrase("Apple Installer Package - *.pkg") & vbNewLine & _
                               LanguageResources.GetPhrase("Apple Master Installer Package - *.mpkg") & vbNewLine & _
                               LanguageResources.GetPhrase("Apple Disk Image File - *.dmg") & vbNewLine & vbNewLine & _
                               LanguageResources.GetPhrase("Please Note:") & vbNewLine & LanguageResources.GetPhrase("The MAC installer file will be sent to the ticked users. Users who are not on an Apple MAC will be ignored") & "."

                    ButtonX1.Text = LanguageResources.GetPhrase("Send")

                Else
                    Panel1.Visible = True

                    PictureBox1.Image = My.Resources.action_send_file

                    lblSendOptions.Text = LanguageResources.GetPhrase("Send Options:")
                    chkHomefolder.Text = LanguageResources.GetPhrase("Save file(s) to users home directory (under TaltetraDownloads)")
                    chkFileLocation.Text = LanguageResources.GetPhrase("Save file(s) to the following location:")
                    chkRunAfterSend.Text = LanguageResources.GetPhrase("Run the file after sending")
                    chkRunAsLoggedInuser.Text = LanguageResources.GetPhrase("Perform operation as logged in user")
                    chkRunAsOtherUser.Text = LanguageResources.GetPhrase("Perform operation as:")
                    lblDescription.Text = LanguageResources.GetPhrase("This feature allows you to send a file(s) to all the users selected.")

                    txtUsername.WatermarkText = LanguageResources.GetPhrase("Domain\Username")

                    txtPassword.WatermarkText = LanguageResources.GetPhrase("Password")
                    txtCommandParams.WatermarkText = LanguageResources.GetPhrase("Extra Parameters ( e.g- /q )")
                    btnSend.Text = LanguageResources.GetPhrase("Send")
                    txtSaveto.WatermarkText = LanguageResources.GetPhrase("e.g - H:\ (the users Home Drive)")

                    chkRunAsLoggedInuser.Enabled = True
                    chkRunAsOtherUser.Enabled = True
                    GroupPanel2.Enabled = True
                End If


            End If

            ' The form opens at its minimum size. After that the browser is anchored on all four
            ' sides, so it grows when the user enlarges the window.
            Me.Size = Me.MinimumSize
            FileFolderBrowser1.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
            scaleIcon(My.Resources.action_send_file, 0.5, Me.Icon)
            DevComponents.DotNetBar.MessageBoxEx.EnableGlass = False
            AddHandler DevComponents.DotNetBar.LocalizationKeys.LocalizeString, AddressOf LanguageResources.LocalizeMessageBoxString
            lblSendFileHeader.Text = LanguageResources.GetPhrase("Select File(s) to send:")


            ' When run-as is not allowed the credentials group is hidden, and the parameters box
            ' moves to the group's vertical position at the save-to box's x position, enabled, so
            ' extra parameters can still be given.
            GroupPanel2.Visible = allowedToRunAs

            If allowedToRunAs = False Then
                Dim loc As Point = New Point(txtSaveto.Location.X, GroupPanel2.Location.Y)
                txtCommandParams.Location = loc
                txtCommandParams.Enabled = True
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs on the UI thread and only gathers the input; the zipping and uploading happen on a pool
    ''' thread.
    ''' </summary>
    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Try
            'Show progress bar and start a thread to zip up the files

            Dim filenames As List(Of String) = FileFolderBrowser1.SelectedFilesOrFolders

            If filenames.Count = 0 Then
                'Show an error if there are no files chosen
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResources.GetPhrase("Please choose a file that you would like to send"), "Taltetra - " & LanguageResources.GetPhrase("Send File"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            'Get the parameters to send with file
            Dim saveTo As String = IIf(chkHomefolder.Checked, ".", txtSaveto.Text) '. is the unc share on the server
            Dim userName As String = IIf(chkRunAsLoggedInuser.Checked, "", txtUsername.Text)
            Dim password As String = IIf(chkRunAsLoggedInuser.Checked, "", txtPassword.Text)
            Dim parameters As String = txtCommandParams.Text
            Dim runFileAfterSend As Boolean = chkRunAfterSend.Checked
            Dim runfilePath As String = ""

            ' A file to run is named only when exactly one item is selected. With several items
            ' runfilePath stays empty, even with the run option checked.
            If runFileAfterSend Then
                If filenames.Count = 1 Then runfilePath = filenames(0)
            End If

            ' Install mode overrides the form's options: home folder, no credentials, "INSTALL" as
            ' parameters and run after send. runfilePath is not recomputed.
            If MACInstallMode Then
                saveTo = "."
                userName = ""
                password = ""
                parameters = "INSTALL"
                runFileAfterSend = True
            End If

            ' Ensures a trailing backslash. "H:" becomes "H:\" and "." becomes ".\"; "H:\" is left
            ' as is. An empty string also stays empty, because LastIndexOf gives -1, which equals
            ' Length - 1.
            If saveTo.LastIndexOf("\") <> (saveTo.Length - 1) Then saveTo = saveTo + "\"

            ' Six fields joined by Chr(1), in a fixed order. Example: ".\", True, no user, no
            ' password, "/q" and "C:\a.exe" give ".\␁True␁␁␁/q␁C:\a.exe".
            Dim paramsList As String = saveTo + Chr(1) + CStr(runFileAfterSend) + Chr(1) + userName + Chr(1) + password + Chr(1) + parameters + Chr(1) + runfilePath

            ' QueueUserWorkItem passes a single state object, so the selection and the option
            ' string travel together as one array.
            Dim args As Object() = {filenames, paramsList}

            ' Zipping and uploading run on a pool thread so the dialog stays responsive. Sending is
            ' disabled first, so a second click cannot start another send until this one ends.
            setBtnSendEnabled(False)
            ThreadPool.QueueUserWorkItem(AddressOf Me.zipupFilesAndSend, args)
        Catch ex As Exception
            clsUtils.LogToFile("exception=" & ex.ToString(), "C:\TaltetraCriticalErrors.txt")
            Me.btnSend.Enabled = True
            m_FileSender.Cleanup()
            PBSend.Value = 0
        End Try

    End Sub

    ''' <summary>
    ''' Only per-entry byte events with a positive total are used, so the bar restarts for each
    ''' entry. Example: 3 of 12 MB read gives 25, shown as "Zipping: 25%".
    ''' </summary>
    Private Sub ZipProgress(ByVal sender As Object, ByVal e As SaveProgressEventArgs)
        If e.EventType = ZipProgressEventType.Saving_EntryBytesRead AndAlso e.TotalBytesToTransfer > 0 Then
            Dim percent As Double = e.BytesTransferred / e.TotalBytesToTransfer * 100
            updateProgress(CLng(percent), LanguageResources.GetPhrase("Zipping: "))
        End If
    End Sub

    ''' <summary>
    ''' Worker for one send: wait, show progress, zip, ask for an upload address, then connect and
    ''' upload. FileComplete finishes the send later.
    ''' </summary>
    Private Sub zipupFilesAndSend(ByVal obj As Object)
        'This extracts the information required from the object passed in

        Do While System.IO.File.Exists("c:\temp\wait.txt") And Debugger.IsAttached = False
            ' Polls once a second while that marker file exists, unless a debugger is attached.
            Threading.Thread.Sleep(1000)
        Loop

        Thread.Sleep(1000)

        setBtnSendEnabled(False)
        ' This runs on a pool thread, so the progress controls are set on the UI thread.
        Me.BeginInvoke(New MethodInvoker(Sub()
                                             lblSendProgress.Visible = True
                                             PBSend.Value = 0
                                             PBSend.Maximum = 100
                                             PBSend.Visible = True
                                             PBSend.Text = LanguageResources.GetPhrase("Zipping file(s)")
                                         End Sub))

        'Zip up the file
        Dim args As Object() = CType(obj, Object())
        Dim filenames As List(Of String) = CType(args(0), List(Of String))
        Dim paramsList As String = CType(args(1), String)

        ' A GUID in the temp folder, with no extension, gives each send its own archive name.
        m_tempFileName = Path.GetTempPath + Guid.NewGuid.ToString
        Dim packingSuccessful As Boolean = False
        Dim zipFiles As New List(Of String)

       

        ' UTF-8 entry names keep non-ASCII file names intact in the archive.
        Using zip As ZipFile = New ZipFile(System.Text.Encoding.UTF8)
            For Each filename As String In filenames
                ' Selected paths that are neither an existing file nor an existing folder are
                ' skipped. One added item is enough to set packingSuccessful.
                If File.Exists(filename) Then
                    zipFiles.Add(filename)
                    ' Files go into the archive's root; of two selected files with the same name
                    ' the second goes in as "name (2).ext".
                    clsUtils.AddToZipRoot(zip, filename)
                    packingSuccessful = True
                ElseIf Directory.Exists(filename) Then
                    ' A folder keeps its own name below the archive root. For example,
                    ' "C:\Data\Reports" is stored under "Reports" (a second folder of that name
                    ' under "Reports (2)").
                    clsUtils.AddToZipRoot(zip, filename)
                    packingSuccessful = True
                    zipFiles.Add(filename)
                End If
            Next filename

            ' Attached before Save, because Save is the call that raises the progress events.
            AddHandler zip.SaveProgress, AddressOf ZipProgress
            ' The archive is written even when nothing was added; only the packingSuccessful check
            ' decides whether to upload.
            zip.Save(m_tempFileName)
        End Using

        If packingSuccessful Then
            'UPLOAD FILE
            'Zip saved up, now we will upload the zipfile to the server ready for the computers to download

            'Get the port the server will be listening to from TaltetraServer
            'Start the client and upload the file, passing in a callback method where we can setup the command to send to the machines
            updateProgress(0, "")

            ' The pipe server answers "false" (any case) on failure. Otherwise the answer is
            ' "host:port,remoteName", which the splits below depend on.
            Dim serverIPandPort As String = myNamedPipe.SendMessageToPipeServer("IMPERONPC" & TaltetraCommon.clsCreateProcess.GetSessionIdOfApplication(), "UPLOADFILEFORTRANSFER" & Chr(2) & m_tempFileName, True)

            If serverIPandPort.ToLower = "false" Then
                MessageBox.Show(LanguageResources.GetPhrase("Error sending message to server."))
                File.Delete(m_tempFileName)
                setBtnSendEnabled(True)
                Exit Sub
            End If
            Dim serverAddress As String
            Dim remoteFilename As String
            Dim remoteIP As String
            Dim remotePort As String

            ' Example: "srv:5000,ab12" gives remoteIP "srv", remotePort "5000" and remoteFilename
            ' "ab12".
            serverAddress = serverIPandPort.Split(",")(0)
            remoteFilename = serverIPandPort.Split(",")(1)

            remoteIP = serverAddress.Split(":")(0)
            remotePort = serverAddress.Split(":")(1)

            If m_FileSender IsNot Nothing Then
                m_FileSender = Nothing
            End If

            ' A fresh client per send, so the delegate checks below always find the delegates
            ' empty and wire them to this form.
            m_FileSender = New FileTransferClient.Client
            With (m_FileSender)
                .TheStatusDelegate = Nothing
                If .TheFileCompleteDelegate Is Nothing Then .TheFileCompleteDelegate = AddressOf FileComplete
                If .TheProgressDelegate Is Nothing Then .TheProgressDelegate = AddressOf SendFileProgress
                .RemotePort = CInt(remotePort)
                .RemoteIP = remoteIP
                .FileName = m_tempFileName
                ' The server only receives the GUID file name, not the local temp path.
                .FileNameForServer = Path.GetFileName(m_tempFileName)

                ' Format: "SENDFILE", Chr(2), then these Chr(1)-separated fields: temp path, the
                ' six option fields, remote name, "True" and the source paths joined by ", ".
                m_sendFileCommand = "SENDFILE" & Chr(2) & m_tempFileName & Chr(1) & paramsList & Chr(1) & remoteFilename & Chr(1) & True & Chr(1) & Join(zipFiles.ToArray, ", ")
                .Connect()

                ' The upload starts only when the connection succeeded. Otherwise FileComplete
                ' never runs for this archive, so the failure is reported, the archive deleted
                ' and sending enabled again here.
                If m_FileSender.IsConnected Then
                    .Send()
                Else
                    MessageBox.Show(LanguageResources.GetPhrase("Error sending message to server."))
                    File.Delete(m_tempFileName)
                    setBtnSendEnabled(True)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Invoke is synchronous, so a worker thread calling this waits until the UI has been updated.
    ''' The progress bar and label are shown only while sending is disabled.
    ''' </summary>
    Private Sub setBtnSendEnabled(ByVal enabled As Boolean)
        If btnSend.InvokeRequired Then
            btnSend.Invoke(New delsetBtnSendEnabled(AddressOf setBtnSendEnabled), enabled)
            Exit Sub
        End If

        btnSend.Enabled = enabled
        ' ButtonX1 is the send button on the install panel, so both buttons change state together.
        ButtonX1.Enabled = enabled
        PBSend.Visible = Not enabled
        PBSend.Value = 0
        lblSendProgress.Visible = Not enabled
    End Sub

    Private Delegate Sub delsetBtnSendEnabled(ByVal enabled As Boolean)

    ''' <summary>
    ''' Each of these handlers enables a text box only while its option is checked.
    ''' </summary>
    Private Sub chkRunAsOtherUser_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRunAsOtherUser.CheckedChanged
        txtUsername.Enabled = chkRunAsOtherUser.Checked
        txtPassword.Enabled = chkRunAsOtherUser.Checked
    End Sub

    Private Sub chkRunAfterSend_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRunAfterSend.CheckedChanged
        txtCommandParams.Enabled = chkRunAfterSend.Checked
    End Sub

    Private Sub chkFileLocation_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFileLocation.CheckedChanged
        txtSaveto.Enabled = chkFileLocation.Checked
    End Sub

    Private Sub FRMSendFile_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Lets the form finish painting before the browser starts filling in its folder tree.
        Application.DoEvents()
        FileFolderBrowser1.IncludeFiles = True
        ' Install mode limits the browser to installer package and disk image extensions.
        If MACInstallMode Then
            FileFolderBrowser1.AddFileFilter(".pkg")
            FileFolderBrowser1.AddFileFilter(".dmg")
            FileFolderBrowser1.AddFileFilter(".mpkg")
        End If
        ' The browser receives localized labels for its root nodes and for the free-space text.
        FileFolderBrowser1.StartFolderBrowser(LanguageResources.GetPhrase("Desktop"), LanguageResources.GetPhrase("My Documents"), LanguageResources.GetPhrase("Computer"), LanguageResources.GetPhrase("free space"))
        FileFolderBrowser1.Focus()
    End Sub

    Private Sub ButtonX1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonX1.Click
        ' Uses the same send path as btnSend, including the install-mode overrides.
        Me.btnSend_Click(sender, e)
    End Sub

    Private Sub btnChooserSelect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnChooserSelect.Click
        ' Only in chooser mode. Setting DialogResult to OK closes the form when at least one item
        ' is selected; with nothing selected, a message is shown and the form stays open.
        If fileChooser Then
            If FileFolderBrowser1.SelectedFilesOrFolders.Count > 0 Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Exit Sub
            Else
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResources.GetPhrase("Please choose a file that you would like to send"), "Taltetra - " & LanguageResources.GetPhrase("Send File"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If
    End Sub

End Class
