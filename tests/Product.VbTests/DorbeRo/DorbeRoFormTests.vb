Imports System.IO
Imports DevComponents.AdvTree
Imports Xunit

Namespace DorbeRo

    ''' <summary>
    ''' The screens in this process, as Sub Main opens them (modMain is the program's Friend module,
    ''' so its language and parent are set through reflection).
    ''' </summary>
    <Collection("DorbeRoPipes")>
    Public Class DorbeRoFormTests

        Private Shared Sub SetMain(name As String, value As Object)
            GetType(Global.DorbeRo.clsNamedPipes).Assembly.GetType("DorbeRo.modMain").GetField(name).SetValue(Nothing, value)
        End Sub

        Public Sub New()
            SetMain("LanguageResources", New LanguageResources.clsLanguageResources("english"))
        End Sub

        Private Shared Function Find(Of T As Control)(form As Control, name As String) As T
            Return CType(form.Controls.Find(name, True)(0), T)
        End Function

        ''' <summary>True once the form's Shown has filled its FileFolderBrowser (Desktop, My Documents, Computer).</summary>
        Private Shared Function BrowserReady(form As Form) As Boolean
            Return CType(Find(Of Control)(form, "FileFolderBrowser1").Controls(0), AdvTree).Nodes.Count = 3
        End Function

        ''' <summary>
        ''' Picks files in a FileFolderBrowser as a user does: Computer, the root drive, then each folder;
        ''' each file after the first is added to the selection (Ctrl+click).
        ''' </summary>
        Private Shared Sub PickFile(browser As Control, ParamArray filePaths As String())
            Dim tree As AdvTree = CType(browser.Controls(0), AdvTree)
            For Each filePath As String In filePaths
                Dim node As Node = tree.Nodes(2).Nodes.Cast(Of Node)().First(Function(n) CStr(n.Tag) = "/")
                For Each part As String In filePath.Split("/"c).Where(Function(s) s <> "")
                    node.Expand()
                    node = node.Nodes.Cast(Of Node)().First(Function(n) n.Text = part)
                Next
                If filePath Is filePaths(0) Then tree.SelectedNode = node Else tree.SelectedNodes.Add(node)
            Next
        End Sub

        Private Shared Function NewFile(text As String) As String
            Dim file As String = Path.Combine(NewTempDir(), "essay.txt")
            IO.File.WriteAllText(file, text)
            Return file
        End Function

        Private Shared Function Sent(client As PipeServer, prefix As String) As String()
            SyncLock client.Requests
                Return client.Requests.Where(Function(r) r.StartsWith(prefix)).ToArray()
            End SyncLock
        End Function

        Private Shared Function ZipEntries(zipPath As String) As List(Of String)
            Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(zipPath)
                Return zip.Entries.Select(Function(e) e.FileName).ToList()
            End Using
        End Function

        <Fact>
        Public Sub AupAnswerGoesToTheClientAndTheLockScreenLocksUntilUnlocked()
            Using client As New PipeServer("IMPERONPC" & Session, Function(r) "True")
                Dim parent As New Global.DorbeRo.frmUtilsParent
                SetMain("thisParent", parent)
                Try
                    parent.DoAction("SHOWAUP", "{\rtf1\ansi Use the school computers for school work only.}")
                    Dim aup As Form = parent.m_aup.m_form
                    Assert.True(aup.Visible)
                    Application.DoEvents()
                    Find(Of Button)(aup, "btnYes").PerformClick()
                    Assert.True(WaitFor(Function() client.Has("SHOWAUP" & Chr(2) & "True"), 10000))
                    Assert.True(aup.IsDisposed OrElse Not aup.Visible)

                    parent.DoAction("LOCK", "This computer has been locked by your teacher")
                    Dim lock As Global.DorbeRo.frmLock = parent.m_lock
                    Application.DoEvents()
                    Assert.Equal("This computer has been locked by your teacher", lock.ReasonLocked)
                    ' A user cannot close it.
                    lock.Close()
                    Assert.True(lock.Visible)
                    parent.DoAction("UNLOCK", "")
                    Assert.True(lock.IsDisposed OrElse Not lock.Visible)
                    Assert.True(WaitFor(Function() client.Has("UTILSDONE"), 10000))
                Finally
                    parent.allowAppToClose = True
                    parent.Dispose()
                    SetMain("thisParent", Nothing)
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub CollectFileConsoleReceivesTheHandInIntoTheDownloadFolder()
            Using client As New PipeServer("IMPERONPC" & Session, Function(r) If(r = "GETTICKEDUSERS", "alice", "True"))
                Dim form As New Global.DorbeRo.frmCollectFile
                form.Show()
                Try
                    Dim folder As String = NewTempDir()
                    Find(Of Control)(form, "TextBoxX1").Text = folder
                    Find(Of Button)(form, "BTNCollect").PerformClick()
                    Dim ask As String = client.First("COLLECTFILE" & Chr(2) & "ASK" & Chr(1))
                    Assert.NotNull(ask)
                    ' The workstation of alice hands in her zip.
                    Dim zipPath As String = Path.Combine(NewTempDir(), "alice-1.zip")
                    Using zip As New Ionic.Zip.ZipFile()
                        zip.AddFile(NewFile("my essay"), ".")
                        zip.Save(zipPath)
                    End Using
                    Dim workstation As New FileTransferClient.Client With {.RemoteIP = "127.0.0.1", .RemotePort = CInt(ask.Split(Chr(1))(1)), .FileName = zipPath, .FileNameForServer = "alice-1.zip"}
                    workstation.Connect()
                    workstation.Send()
                    Assert.True(WaitFor(Function() Directory.GetFiles(folder, "essay.txt", SearchOption.AllDirectories).Length = 1, 15000))
                    Dim received As String = Directory.GetFiles(folder, "essay.txt", SearchOption.AllDirectories)(0)
                    Assert.StartsWith("alice-", Path.GetFileName(Path.GetDirectoryName(received)))
                    Assert.Equal("my essay", File.ReadAllText(received))
                    workstation.Cleanup()
                Finally
                    form.Close()
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub SendFileConsoleZipsUploadsAndAsksTheServerToDeliver()
            Dim recv As String = NewTempDir() & Path.DirectorySeparatorChar
            Dim server As New FileTransferServer.Server With {.Direction = FileTransferDll.FileDirection.RECV, .RecvFolder = recv, .Port = DorbeRoTests.FreePort()}
            server.Listen("TaltetraFileTransfer")
            Assert.True(WaitFor(Function() server.Listening, 5000))
            Using client As New PipeServer("IMPERONPC" & Session, Function(r) If(r.StartsWith("UPLOADFILEFORTRANSFER"), "127.0.0.1:" & server.Port & ",remote1", "True"))
                Dim form As New Global.DorbeRo.FRMSendFile
                form.Show()
                ' As on Windows under a debugger, a control used from a thread other than its own throws.
                Control.CheckForIllegalCrossThreadCalls = True
                Try
                    Assert.True(WaitFor(Function() BrowserReady(form), 10000))
                    Dim file As String = NewFile("worksheet")
                    Dim other As String = NewFile("answers")
                    PickFile(Find(Of Control)(form, "FileFolderBrowser1"), file)
                    Dim send As Button = Find(Of Button)(form, "btnSend")
                    send.PerformClick()
                    ' Sending is off at once (as is the Send of the Mac install page), so a second click
                    ' cannot start a second send beside this one.
                    Assert.False(send.Enabled)
                    Assert.False(Find(Of Button)(form, "ButtonX1").Enabled)
                    Assert.True(WaitFor(Function() client.First("SENDFILE" & Chr(2)) IsNot Nothing, 20000))
                    Dim command As String() = client.First("SENDFILE" & Chr(2)).Substring(9).Split(Chr(1))
                    ' Temp archive, save path, run flag, user, password, parameters, file to run, remote name, True, files.
                    Assert.Equal({".\", "False", "", "", "", "", "remote1", "True", file}, command.Skip(1).ToArray())
                    Assert.True(WaitFor(Function() server.NumClientsDone = 1, 10000))
                    Dim uploaded As String = Path.Combine(recv, Path.GetFileName(command(0)))
                    Assert.Equal({"essay.txt"}, ZipEntries(uploaded).ToArray())

                    ' Two files of the same name from two folders both go.
                    Assert.True(WaitFor(Function() send.Enabled, 10000))
                    PickFile(Find(Of Control)(form, "FileFolderBrowser1"), file, other)
                    send.PerformClick()
                    Assert.True(WaitFor(Function() Sent(client, "SENDFILE" & Chr(2)).Length = 2 AndAlso server.NumClientsDone = 2, 20000))
                    command = Sent(client, "SENDFILE" & Chr(2))(1).Substring(9).Split(Chr(1))
                    Assert.Equal(file & ", " & other, command(9))
                    Assert.Equal({"essay.txt", "essay (2).txt"}, ZipEntries(Path.Combine(recv, Path.GetFileName(command(0)))).ToArray())
                    Assert.True(WaitFor(Function() send.Enabled, 10000))

                    ' With no transfer server to take the upload, the send ends with an error and can be tried again.
                    server.Stop()
                    ' Mono's modal box disables the forms of every thread, so the check is off for it.
                    Control.CheckForIllegalCrossThreadCalls = False
                    send.PerformClick()
                    Dim box As Form = Nothing
                    Assert.True(WaitFor(Function()
                                            box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso f.InvokeRequired)
                                            Return box IsNot Nothing
                                        End Function, 20000))
                    Assert.Equal("Error sending message to server.", CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
                    box.BeginInvoke(New MethodInvoker(AddressOf box.Close))
                    Assert.True(WaitFor(Function() send.Enabled, 10000))
                    Assert.False(IO.File.Exists(Sent(client, "UPLOADFILEFORTRANSFER").Last().Split(Chr(2))(1)))
                Finally
                    Control.CheckForIllegalCrossThreadCalls = False
                    form.Close()
                    server.Stop()
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub CollectFileWorkstationHandsInThePickedFile()
            Dim recv As String = NewTempDir() & Path.DirectorySeparatorChar
            Dim console As New FileTransferServer.Server With {.Direction = FileTransferDll.FileDirection.RECV, .RecvFolder = recv, .Port = DorbeRoTests.FreePort()}
            console.Listen("TaltetraFileTransfer")
            Assert.True(WaitFor(Function() console.Listening, 5000))
            Dim file As String = NewFile("handed in")
            Dim other As String = NewFile("handed in too")
            Dim notes As String() = {Path.Combine(NewTempDir(), "notes"), Path.Combine(NewTempDir(), "notes")}
            For Each folder As String In notes
                Directory.CreateDirectory(folder)
                IO.File.WriteAllText(Path.Combine(folder, "page.txt"), folder)
            Next
            ' The user picks two files and two folders (each two of the same name) in the chooser and presses Select.
            Dim user As New Timer With {.Interval = 300}
            AddHandler user.Tick,
                Sub()
                    Dim chooser As Form = Application.OpenForms.OfType(Of Global.DorbeRo.FRMSendFile)().FirstOrDefault()
                    If chooser Is Nothing OrElse Not chooser.Visible OrElse Not BrowserReady(chooser) Then Return
                    user.Stop()
                    PickFile(Find(Of Control)(chooser, "FileFolderBrowser1"), file, other, notes(0), notes(1))
                    Find(Of Button)(chooser, "btnChooserSelect").PerformClick()
                End Sub
            user.Start()
            Try
                Dim runner As New Global.DorbeRo.clsFileRunner
                runner.SendFileToConsole({"COLLECTFILE_WORKSTATION", "english", "127.0.0.1", console.Port.ToString(), "Hand in your essay"})
                Assert.True(WaitFor(Function() console.NumClientsDone = 1, 10000))
                Dim handedIn As String() = Directory.GetFiles(recv, Environment.UserName & "-*" & Global.DorbeRo.clsFileRunner.zipFileExtention)
                Assert.Single(handedIn)
                Assert.Equal({"essay.txt", "essay (2).txt", "notes/", "notes/page.txt", "notes (2)/", "notes (2)/page.txt"}, ZipEntries(handedIn(0)).ToArray())
            Finally
                user.Dispose()
                console.Stop()
            End Try
        End Sub

        <Fact>
        Public Sub RemoteBroadcastSwallowsCommandKeysButPassesAltF4OnToClose()
            Using broadcast As New Global.DorbeRo.FRMRemoteBroadcast
                Dim processCmdKey As Reflection.MethodInfo = GetType(Form).GetMethod("ProcessCmdKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Assert.True(CBool(processCmdKey.Invoke(broadcast, {New Message(), Keys.Tab})))
                Assert.False(CBool(processCmdKey.Invoke(broadcast, {New Message(), Keys.Alt Or Keys.F4})))
            End Using
        End Sub

    End Class

End Namespace
