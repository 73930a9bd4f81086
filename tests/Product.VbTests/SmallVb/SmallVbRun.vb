Imports System.IO
Imports System.Text
Imports System.Threading

Namespace SmallVb

    ''' <summary>
    ''' Starts the small programs under Mono from the test's output folder, in a pipe scope of this test run
    ''' (NAMED_PIPE_SCOPE of the kernel32 stand-in, stubs/Kernel32Pipes).
    ''' </summary>
    Friend Module SmallVbRun

        Friend ReadOnly PipeScope As String = "smallvb-" & Process.GetCurrentProcess().Id

        Sub New()
            Environment.SetEnvironmentVariable("NAMED_PIPE_SCOPE", PipeScope)
        End Sub

        Friend ReadOnly Property BinDir As String
            Get
                Return Path.GetDirectoryName(New Uri(GetType(SmallVbRun).Assembly.CodeBase).LocalPath)
            End Get
        End Property

        Friend Function RepoDir() As String
            Dim dir As String = BinDir
            While Not Directory.Exists(Path.Combine(dir, "stubs", "WindowsCommands"))
                dir = Path.GetDirectoryName(dir)
            End While
            Return dir
        End Function

        Friend Function NewTempDir() As String
            Dim dir As String = Path.Combine(Path.GetTempPath(), "smallvb-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir)
            Return dir
        End Function

        ''' <summary>Runs mono exePath args; returns the exit code, or Nothing when it has not ended within timeoutMs (it is then killed).</summary>
        Friend Function RunProgram(exePath As String, args As String, env As Dictionary(Of String, String), timeoutMs As Integer) As Integer?
            Dim info As New ProcessStartInfo("mono", """" & exePath & """ " & args) With {.UseShellExecute = False}
            info.EnvironmentVariables("NAMED_PIPE_SCOPE") = PipeScope
            If env IsNot Nothing Then
                For Each pair In env
                    info.EnvironmentVariables(pair.Key) = pair.Value
                Next
            End If
            Using p As Process = Process.Start(info)
                If p.WaitForExit(timeoutMs) Then Return p.ExitCode
                p.Kill()
                Return Nothing
            End Using
        End Function

    End Module

    ''' <summary>Serves \\.\pipe\name through the kernel32 stand-in: answers each request with reply(request) and keeps the requests, until disposed.</summary>
    Friend Class PipeServer
        Implements IDisposable

        Private Declare Function CreateNamedPipe Lib "libkernel32pipes.so" Alias "CreateNamedPipeA" (name As String, openMode As Integer, pipeMode As Integer, maxInstances As Integer, outSize As Integer, inSize As Integer, timeout As Integer, sa As IntPtr) As Integer
        Private Declare Function ConnectNamedPipe Lib "libkernel32pipes.so" (pipe As Integer, overlapped As IntPtr) As Integer
        Private Declare Function CreateFile Lib "libkernel32pipes.so" Alias "CreateFileA" (name As String, access As Integer, share As Integer, sa As IntPtr, disposition As Integer, flags As Integer, template As IntPtr) As Integer
        Private Declare Function ReadFile Lib "libkernel32pipes.so" (file As Integer, buffer As Byte(), size As Integer, ByRef read As Integer, overlapped As IntPtr) As Integer
        Private Declare Function WriteFile Lib "libkernel32pipes.so" (file As Integer, buffer As Byte(), size As Integer, ByRef written As Integer, overlapped As IntPtr) As Integer
        Private Declare Function CloseHandle Lib "libkernel32pipes.so" (handle As Integer) As Integer

        Friend ReadOnly Requests As New List(Of String)
        Private ReadOnly m_Name As String
        Private ReadOnly m_Thread As Thread
        Private m_Stop As Boolean

        Shared Sub New()
            Environment.SetEnvironmentVariable("NAMED_PIPE_SCOPE", PipeScope)
        End Sub

        Friend Sub New(name As String, reply As Func(Of String, String))
            Dim pipeName As String = "\\.\pipe\" & name
            m_Name = pipeName
            Dim h As Integer = CreateNamedPipe(pipeName, 3, 6, 255, 65536, 65536, 500, IntPtr.Zero)
            m_Thread = New Thread(
                Sub()
                    While ConnectNamedPipe(h, IntPtr.Zero) <> 0 AndAlso Not m_Stop
                        Dim buffer(65535) As Byte
                        Dim read As Integer
                        ReadFile(h, buffer, buffer.Length, read, IntPtr.Zero)
                        Dim request As String = Encoding.UTF8.GetString(buffer, 0, read)
                        SyncLock Requests
                            Requests.Add(request)
                        End SyncLock
                        Dim answer As Byte() = Encoding.UTF8.GetBytes(reply(request))
                        WriteFile(h, answer, answer.Length, read, IntPtr.Zero)
                        Dim nextInstance As Integer = CreateNamedPipe(pipeName, 3, 6, 255, 65536, 65536, 500, IntPtr.Zero)
                        CloseHandle(h)
                        h = nextInstance
                    End While
                    CloseHandle(h)
                End Sub) With {.IsBackground = True}
            m_Thread.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Stop = True
            CloseHandle(CreateFile(m_Name, 0, 0, IntPtr.Zero, 3, 0, IntPtr.Zero))
            m_Thread.Join(5000)
        End Sub

    End Class

End Namespace
