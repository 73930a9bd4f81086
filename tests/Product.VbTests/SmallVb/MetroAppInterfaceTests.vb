Imports System.IO
Imports System.Reflection
Imports System.Text
Imports MetroAppInterface
Imports Xunit

Namespace SmallVb

    ''' <summary>
    ''' The package discovery of this process with its pipe TaltetraNPMet&lt;session&gt;; the apps are the stand-in
    ''' packages of APPX_PACKAGES_FILE. Under Mono the discovery cannot look up the user's SID (NTAccount.Translate),
    ''' so the test puts the discovered package in place itself.
    ''' </summary>
    <Collection("SmallVbPipes")>
    Public Class MetroAppInterfaceTests
        Implements IDisposable

        Private Const FullName As String = "Microsoft.WindowsCalculator_10.1910.0.0_x64__8wekyb3d8bbwe"
        Private ReadOnly m_Dir As String = NewTempDir()
        Private ReadOnly m_Discovery As PackageDiscovery

        Public Sub New()
            File.WriteAllText(Path.Combine(m_Dir, "packages.txt"), FullName & vbTab & "Calculator" & vbTab & "/bin/sleep 60")
            Environment.SetEnvironmentVariable("APPX_PACKAGES_FILE", Path.Combine(m_Dir, "packages.txt"))
            m_Discovery = New PackageDiscovery()
            Form1.PackageDiscovery = m_Discovery
            m_Discovery.PackagesDiscovered.Add(FullName, New MetroPackage With {.FriendlyName = FullName, .AppUserModelId = "Microsoft.WindowsCalculator_8wekyb3d8bbwe!App"})
            ' The pipe's listening thread binds its name (an abstract socket of the kernel32 stand-in) in the background.
            DorbeRo.WaitFor(Function() File.ReadAllText("/proc/net/unix").Contains("TaltetraNPMet" & Process.GetCurrentProcess().SessionId), 5000)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The program's timers run for its lifetime; this process goes on with other tests.
            TimerOf(m_Discovery, "_taltetraResponseChecker")?.Stop()
            TimerOf(GetType(PackageDiscovery).GetField("packageBlocker", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(m_Discovery), "_blocktimer")?.Stop()
            m_Discovery.namedPipe.StopPipe()
            PackageStateInterface.TerminateProcess(FullName)
            Directory.Delete(m_Dir, True)
        End Sub

        Private Shared Function TimerOf(owner As Object, field As String) As Timers.Timer
            Return CType(owner.GetType().GetField(field, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner), Timers.Timer)
        End Function

        Private Shared Function Send(command As String, param As String) As String
            Dim message As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(command & Chr(1) & param))
            Return New clsNamedPipes(Nothing, 1).SendMessageToPipeServer("TaltetraNPMet" & Process.GetCurrentProcess().SessionId, message, True)
        End Function

        <Fact>
        Public Sub ABlockListEndsALaunchedApp()
            Assert.Equal("True", Send("LAUNCH", FullName))
            Assert.Equal(MetroPackage.AppState.RUNNING, PackageStateInterface.GetPackageExecutionState(FullName))

            Dim blocks As New ApplicationDataDLL.MetroBlockStatus()
            blocks.Blocks.Add(FullName)
            Assert.Equal("True", Send("BLOCKLIST", TaltetraCommon.clsXMLSerialise.Serialise(blocks, Nothing)))

            ' The block check runs every three seconds.
            Dim until As Date = Date.Now.AddSeconds(10)
            While PackageStateInterface.GetPackageExecutionState(FullName) = MetroPackage.AppState.RUNNING AndAlso Date.Now < until
                Threading.Thread.Sleep(200)
            End While
            Assert.Equal(MetroPackage.AppState.TERMINATED, PackageStateInterface.GetPackageExecutionState(FullName))
        End Sub

        <Fact>
        Public Sub ABlockListThatDoesNotParseIsRefused()
            Assert.Equal("FALSE", Send("BLOCKLIST", "<MetroBlockStatus><Blocks>"))
        End Sub

        <Fact>
        Public Sub AnEarlierSendsLateReplyIsNotTakenForTheReplyOfALaterOne()
            Dim pipe As New clsNamedPipes(Nothing, 1)
            Using late As New PipeServer("MetroLate", Function(r)
                                                          Threading.Thread.Sleep(300)
                                                          Return "True"
                                                      End Function),
                  silent As New PipeServer("MetroSilent", Function(r)
                                                              Threading.Thread.Sleep(1000)
                                                              Return ""
                                                          End Function)
                pipe.SendMessageToPipeServer("MetroLate", "A", False)
                Assert.Equal("", pipe.SendMessageToPipeServer("MetroSilent", "B", True))
            End Using
        End Sub

    End Class

End Namespace
