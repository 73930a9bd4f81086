Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

Namespace DorbeRo

    <Collection("DorbeRoPipes")>
    Public Class DorbeRoTests

        <Fact>
        Public Sub AwaitNamedPipeCommandServesLockAndUnlockAndTellsTheClient()
            Using client As New PipeServer("IMPERONPC" & Session, Function(r) "True")
                Dim p As Process = StartDorbeRo("AWAITNAMEDPIPECOMMAND", "1", "42")
                Try
                    Assert.True(WaitFor(Function() client.Has("NAMED_PIPE_READY" & Chr(1) & Chr(2) & "42"), 20000))
                    Dim pipe As New Global.DorbeRo.clsNamedPipes(Nothing, 1)
                    Dim npu As String = "TaltetraNPU" & Session
                    Assert.Equal("True", pipe.SendMessageToPipeServer(npu, "NETAVAILCHG" & Chr(1) & "False", True))
                    ' A field CBool cannot read fails the command.
                    Assert.Equal("FALSE", pipe.SendMessageToPipeServer(npu, "NETAVAILCHG" & Chr(1) & "maybe", True))
                    Assert.Equal("True", pipe.SendMessageToPipeServer(npu, "LOCK" & Chr(1) & "Exam in progress", True))
                    Assert.False(client.Has("UTILSDONE"))
                    Assert.Equal("True", pipe.SendMessageToPipeServer(npu, "UNLOCK" & Chr(1), True))
                    ' Started to wait for commands, the utilities stay and tell the client they are done.
                    Assert.True(WaitFor(Function() client.Has("UTILSDONE"), 10000))
                    Assert.False(p.HasExited)
                Finally
                    Ended(p, 0)
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub BeginBroadcastConnectsTheViewerAndEndsWhenTheBroadcastStops()
            Dim broadcaster As New TcpListener(IPAddress.Loopback, 0)
            broadcaster.Start()
            Dim port As Integer = CType(broadcaster.LocalEndpoint, IPEndPoint).Port
            ' Options: windowed, window size, respect blank, mash-up, clipboard, port, security
            ' mode, resolution host; then the console's addresses.
            Dim p As Process = StartDorbeRo("BEGINBROADCAST", "True", "0", "True", "", "", port.ToString(), "0", "", "", "127.0.0.1")
            Try
                Dim task = broadcaster.AcceptTcpClientAsync()
                Assert.True(task.Wait(20000))
                Assert.False(p.WaitForExit(1000))
                task.Result.Close()
                ' The viewer breaks, its screen closes and, started for this broadcast, so do the utilities.
                Assert.True(Ended(p, 15000))
            Finally
                broadcaster.Stop()
                If Not p.HasExited Then p.Kill()
            End Try
        End Sub

        <Fact>
        Public Sub SendFileWorkstationUnpacksTheConsolesFileIntoTheFolder()
            Dim source As String = NewTempDir()
            File.WriteAllText(Path.Combine(source, "task.txt"), "homework")
            Dim zipPath As String = Path.Combine(NewTempDir(), "sent.zip")
            Using zip As New Ionic.Zip.ZipFile()
                zip.AddFile(Path.Combine(source, "task.txt"), ".")
                zip.Save(zipPath)
            End Using
            Dim console As New FileTransferServer.Server With {.Direction = FileTransferDll.FileDirection.SEND, .FileName = zipPath, .Port = FreePort()}
            console.Listen("TaltetraFileTransfer")
            Dim saveTo As String = NewTempDir()
            Try
                Dim p As Process = StartDorbeRo("SENDFILE_WORKSTATION", "127.0.0.1", console.Port.ToString(), saveTo, "False", "", "")
                Assert.True(Ended(p, 20000))
                Assert.Equal("homework", File.ReadAllText(Path.Combine(saveTo, "task.txt")))
            Finally
                console.Stop()
            End Try
        End Sub

        <Fact>
        Public Sub RunAppStartsTheProgramWithItsParameters()
            Dim marker As String = Path.Combine(NewTempDir(), "ran.txt")
            Dim p As Process = StartDorbeRo("RUNAPP", "/bin/sh", "-c ""echo ran > " & marker & """")
            Assert.True(Ended(p, 20000))
            Assert.True(WaitFor(Function() File.Exists(marker), 5000))
        End Sub

        <Fact>
        Public Sub FoldersToWatchAndUnknownDialogsAnswerTheClient()
            Using client As New PipeServer("IMPERONPC" & Session, Function(r) "True")
                Assert.True(Ended(StartDorbeRo("FOLDERSTOWATCH"), 20000))
                Assert.StartsWith("FOLDERSTOWATCH" & Chr(2) & "/", client.First("FOLDERSTOWATCH"))
                ' A dialog kind it does not know still gets an answer, an empty path.
                Assert.True(Ended(StartDorbeRo("OPENFILEORSAVEFILEDIALOG", "1", "7", "NOSUCHDIALOG", "*.*"), 20000))
                Assert.True(client.Has("OPENFILEORSAVEFILEDIALOG" & Chr(1) & "7" & Chr(2)))
                ' Without a directory, the groups come back empty rather than not at all.
                Assert.True(Ended(StartDorbeRo("GET_MY_ADGROUPS", "9"), 30000))
                Assert.True(client.Has("GET_MY_ADGROUPS" & Chr(1) & "9" & Chr(2)))
            End Using
        End Sub

        <Fact>
        Public Sub RefreshBrowsersLooksThroughTheInternetExplorerWindowsWithoutFailing()
            ' A window of Internet Explorer's frame class, with none of the document windows inside it that get refreshed.
            Dim ie As IntPtr = X11.OpenWindowOfClass("IEFrame")
            Try
                Dim info As New ProcessStartInfo("mono", """" & Path.Combine(BinDir, "DorbeRo.exe") & """ " & Encode("REFRESHBROWSERS")) With {.UseShellExecute = False, .WorkingDirectory = NewTempDir()}
                info.EnvironmentVariables("XDG_DATA_HOME") = NewTempDir()
                Dim p As Process = Process.Start(info)
                Assert.True(Ended(p, 20000))
                ' A failure would be logged to c:\DorbeRoError.txt, a file of that name in the working folder here.
                Assert.Empty(Directory.GetFiles(info.WorkingDirectory))
            Finally
                X11.CloseConnection(ie)
            End Try
        End Sub

        <Fact>
        Public Sub ScreenshotUrlRepliesWithThePagesImage()
            Dim page As String = Path.Combine(NewTempDir(), "page.html")
            File.WriteAllText(page, "<html><body>Homework</body></html>")
            Using client As New PipeServer("IMPERONPC" & Session, Function(r) "True")
                Assert.True(Ended(StartDorbeRo("SCREENSHOT_URL", New Uri(page).AbsoluteUri, "3"), 30000))
                Dim reply As String = client.First("SCREENSHOT_URL" & Chr(1) & "3" & Chr(2))
                Assert.NotNull(reply)
                Dim fields As String() = reply.Split(Chr(2))
                Using shot As Image = LanviRo.clsUtils.ImageFromBase64Str(fields(2))
                    Assert.Equal(New Size(1024, 768), shot.Size)
                End Using
            End Using
        End Sub

        Friend Shared Function FreePort() As Integer
            Dim l As New TcpListener(IPAddress.Loopback, 0)
            l.Start()
            Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()
            Return port
        End Function

    End Class

End Namespace
