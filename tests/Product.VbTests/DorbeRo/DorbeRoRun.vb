Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports System.Threading

Namespace DorbeRo

    ''' <summary>
    ''' Starts DorbeRo.exe under Mono with a command line it encodes as the client does (Base64 of
    ''' the fields joined by Chr(2)), and stands in for the client's pipe IMPERONPC&lt;session&gt;.
    ''' </summary>
    Friend Module DorbeRoRun

        Friend ReadOnly Property Session As Integer
            Get
                Return Process.GetCurrentProcess().SessionId
            End Get
        End Property

        Friend ReadOnly Property BinDir As String
            Get
                Return Path.GetDirectoryName(New Uri(GetType(DorbeRoRun).Assembly.CodeBase).LocalPath)
            End Get
        End Property

        Friend Function NewTempDir() As String
            Dim dir As String = Path.Combine(Path.GetTempPath(), "dorbero-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir)
            Return dir
        End Function

        Friend Function Encode(ParamArray fields As String()) As String
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(String.Join(Chr(2), fields)))
        End Function

        ''' <summary>Starts mono DorbeRo.exe with the encoded fields, its home in a temp folder.</summary>
        Friend Function StartDorbeRo(ParamArray fields As String()) As Process
            Dim info As New ProcessStartInfo("mono", """" & Path.Combine(BinDir, "DorbeRo.exe") & """ " & Encode(fields)) With {.UseShellExecute = False}
            info.EnvironmentVariables("HOME") = NewTempDir()
            info.EnvironmentVariables("XDG_DATA_HOME") = NewTempDir()
            Return Process.Start(info)
        End Function

        Friend Function Ended(p As Process, timeoutMs As Integer) As Boolean
            If p.WaitForExit(timeoutMs) Then Return True
            p.Kill()
            Return False
        End Function

        ''' <summary>Waits (pumping the forms of this thread) until done() holds or timeoutMs pass.</summary>
        Friend Function WaitFor(done As Func(Of Boolean), timeoutMs As Integer) As Boolean
            Dim watch As Stopwatch = Stopwatch.StartNew()
            While Not done()
                If watch.ElapsedMilliseconds > timeoutMs Then Return False
                Application.DoEvents()
                Thread.Sleep(20)
            End While
            Return True
        End Function

    End Module

    ''' <summary>
    ''' Serves a pipe through System.IO.Pipes in byte mode, as DorbeRo's pipes run under Mono: each
    ''' connection's request is answered with reply(request) and the pipe closed; requests are kept.
    ''' </summary>
    Friend Class PipeServer
        Implements IDisposable

        Friend ReadOnly Requests As New List(Of String)
        Private ReadOnly m_Name As String
        Private m_Listener As Thread
        Private m_Stop As Boolean

        Friend Sub New(name As String, reply As Func(Of String, String))
            m_Name = name
            Dim server As New NamedPipeServerStream(name, PipeDirection.InOut, 10, PipeTransmissionMode.Byte, PipeOptions.None)
            Dim listener As New Thread(
                Sub()
                    While True
                        Try
                            server.WaitForConnection()
                        Catch ex As Exception
                            Exit While
                        End Try
                        Dim current As NamedPipeServerStream = server
                        If Not m_Stop Then server = New NamedPipeServerStream(name, PipeDirection.InOut, 10, PipeTransmissionMode.Byte, PipeOptions.None)
                        Try
                            Dim buffer(1048575) As Byte
                            Dim read As Integer = current.Read(buffer, 0, buffer.Length)
                            If m_Stop Then Exit While
                            SyncLock Requests
                                Requests.Add(Encoding.UTF8.GetString(buffer, 0, read))
                            End SyncLock
                            Dim answer As Byte() = Encoding.UTF8.GetBytes(reply(Encoding.UTF8.GetString(buffer, 0, read)))
                            current.Write(answer, 0, answer.Length)
                        Catch ex As IOException
                            ' The sender went before the answer (it did not wait for one).
                        Finally
                            current.Dispose()
                        End Try
                    End While
                End Sub) With {.IsBackground = True}
            m_Listener = listener
            listener.Start()
        End Sub

        Friend Function Has(request As String) As Boolean
            SyncLock Requests
                Return Requests.Contains(request)
            End SyncLock
        End Function

        Friend Function First(prefix As String) As String
            SyncLock Requests
                Return Requests.FirstOrDefault(Function(r) r.StartsWith(prefix))
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Stop = True
            Try
                Using wake As New NamedPipeClientStream(".", m_Name, PipeDirection.InOut)
                    wake.Connect(1000)
                    wake.WriteByte(0)
                End Using
            Catch ex As Exception
            End Try
            m_Listener.Join(5000)
        End Sub

    End Class

End Namespace
