Imports System.IO
Imports Xunit

Namespace SmallVb

    ''' <summary>
    ''' The service in this process through its debug entry points (FormCheckProcesses, as Form1 calls it); the
    ''' client program is a process named TaltetraClient (a copy of sleep) whose pipe this test serves or not.
    ''' </summary>
    <Collection("SmallVbPipes")>
    Public Class CaldeNexTests
        Implements IDisposable

        Private ReadOnly m_Service As New CaldeNex.Service1()
        Private ReadOnly m_Client As Process

        Public Sub New()
            Dim exe As String = Path.Combine(NewTempDir(), "TaltetraClient")
            File.Copy("/bin/sleep", exe)
            Process.Start(New ProcessStartInfo("chmod", "+x """ & exe & """") With {.UseShellExecute = False}).WaitForExit()
            m_Client = Process.Start(New ProcessStartInfo(exe, "120") With {.UseShellExecute = False})
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Service.StopNamedPipe()
            If Not m_Client.HasExited Then m_Client.Kill()
            m_Client.WaitForExit()
            Directory.Delete(Path.GetDirectoryName(m_Client.StartInfo.FileName), True)
        End Sub

        <Fact>
        Public Sub AClientThatFailsThreeChecksIsDumpedAndEnded()
            m_Service.FormCheckProcesses()
            m_Service.FormCheckProcesses()
            Assert.False(m_Client.HasExited)

            m_Service.FormCheckProcesses()

            Assert.True(m_Client.WaitForExit(5000))
            Dim dumps As String() = Directory.GetFiles(Path.GetTempPath(), "TaltetraClient_" & m_Client.SessionId & "_*.dmp")
            Assert.Contains(dumps, Function(d) ReadShared(d).Contains("Pid:" & vbTab & m_Client.Id & vbLf))
            For Each dump In dumps
                File.Delete(dump)
            Next
        End Sub

        ' The program keeps the dump's FileStream (opened unshared) unclosed, which Mono enforces in this process.
        Private Shared Function ReadShared(file As String) As String
            Using cat As Process = Process.Start(New ProcessStartInfo("cat", """" & file & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                Return cat.StandardOutput.ReadToEnd()
            End Using
        End Function

        <Fact>
        Public Sub AClientIsAskedOnThePipeOfItsSession()
            Using client As New PipeServer("TaltetraNPC" & m_Client.SessionId, Function(r) "TRUE")
                m_Service.FormCheckProcesses()

                Assert.Equal({"IMPERODLL" & Chr(1) & "AREYOURESPONSIVE"}, client.Requests)
            End Using
        End Sub

        <Fact>
        Public Sub TheServiceAnswersOnItsPipe()
            m_Service.StartNamedPipe()

            Assert.Equal("True", New CaldeNex.clsNamedPipes(Nothing, 1).SendMessageToPipeServer("TaltetraNPG", "ANY" & Chr(1), True))
        End Sub

    End Class

End Namespace
