Imports System.IO
Imports System.IO.Pipes
Imports System.Reflection
Imports System.Runtime.InteropServices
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

        ''' <summary>Stops a daemon started for the tests and deletes its folder.</summary>
        Friend Sub StopDaemon(daemon As Process, dir As String)
            Try
                daemon.Kill()
                daemon.WaitForExit()
            Catch ex As Exception
            End Try
            Directory.Delete(dir, True)
        End Sub

        ''' <summary>Calls a method of the program's Friend module modMain.</summary>
        Friend Function CallMain(name As String, args As Object()) As Object
            Return GetType(Global.DorbeRo.clsNamedPipes).Assembly.GetType("DorbeRo.modMain").GetMethod(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args)
        End Function

        Friend Function AllControls(Of T As Control)(parent As Control) As List(Of T)
            Dim found As New List(Of T)
            For Each c As Control In parent.Controls
                If TypeOf c Is T Then found.Add(CType(c, T))
                found.AddRange(AllControls(Of T)(c))
            Next
            Return found
        End Function

        ''' <summary>Clicks the button of the dialog that reads text.</summary>
        Friend Sub Press(dialog As Form, text As String)
            AllControls(Of Button)(dialog).First(Function(b) b.Text = text).PerformClick()
        End Sub

        ''' <summary>
        ''' Answers the modal forms of this thread that open next, one answer each, in order; once
        ''' all are used, closes one more (a dialog that should not have come). Disposing stops it.
        ''' </summary>
        Friend Function AnswerDialogs(ParamArray answers As Action(Of Form)()) As IDisposable
            Dim queue As New Queue(Of Action(Of Form))(answers)
            Dim answered As New List(Of Form)
            Dim timer As New Global.System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                        If f.Modal AndAlso f.Visible AndAlso Not f.InvokeRequired AndAlso Not answered.Contains(f) Then
                            answered.Add(f)
                            If queue.Count = 0 Then timer.Stop()
                            f.BeginInvoke(If(queue.Count > 0, queue.Dequeue(), Sub(d As Form) d.Close()), f)
                            Return
                        End If
                    Next
                End Sub
            timer.Start()
            Return timer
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

    ''' <summary>Windows of other programs on this X display: closing one as its close box does, or opening one of a class.</summary>
    Friend Module X11
        <DllImport("libX11.so.6")> Private Function XOpenDisplay(name As IntPtr) As IntPtr
        End Function
        <DllImport("libX11.so.6")> Private Function XCloseDisplay(display As IntPtr) As Integer
        End Function
        <DllImport("libX11.so.6")> Private Function XDefaultRootWindow(display As IntPtr) As IntPtr
        End Function
        <DllImport("libX11.so.6")> Private Function XQueryTree(display As IntPtr, w As IntPtr, ByRef root As IntPtr, ByRef parent As IntPtr, ByRef children As IntPtr, ByRef count As Integer) As Integer
        End Function
        <DllImport("libX11.so.6")> Private Function XFetchName(display As IntPtr, w As IntPtr, ByRef name As IntPtr) As Integer
        End Function
        <DllImport("libX11.so.6")> Private Function XInternAtom(display As IntPtr, name As String, onlyIfExists As Boolean) As IntPtr
        End Function
        <DllImport("libX11.so.6")> Private Function XSendEvent(display As IntPtr, w As IntPtr, propagate As Boolean, mask As IntPtr, ev As Long()) As Integer
        End Function
        <DllImport("libX11.so.6")> Private Function XFree(data As IntPtr) As Integer
        End Function
        <DllImport("libX11.so.6")> Private Function XCreateSimpleWindow(display As IntPtr, parent As IntPtr, x As Integer, y As Integer, width As UInteger, height As UInteger, border As UInteger, borderColor As ULong, background As ULong) As IntPtr
        End Function
        <DllImport("libX11.so.6")> Private Function XSetClassHint(display As IntPtr, w As IntPtr, hint As IntPtr()) As Integer
        End Function
        <DllImport("libX11.so.6")> Private Function XFlush(display As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' Opens a connection with one top-level window of the class (WM_CLASS) given, as a program of that class does;
        ''' closing the connection (XCloseDisplay) takes the window away.
        ''' </summary>
        Friend Function OpenWindowOfClass(className As String) As IntPtr
            Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
            Dim w As IntPtr = XCreateSimpleWindow(display, XDefaultRootWindow(display), 0, 0, 100, 100, 0, 0, 0)
            XSetClassHint(display, w, {Marshal.StringToHGlobalAnsi(className.ToLower()), Marshal.StringToHGlobalAnsi(className)})
            XFlush(display)
            Return display
        End Function

        Friend Sub CloseConnection(display As IntPtr)
            XCloseDisplay(display)
        End Sub

        <DllImport("libX11.so.6")> Private Function XKeysymToKeycode(display As IntPtr, keysym As IntPtr) As Byte
        End Function

        ''' <summary>Sends each top-level window titled title the event that fill writes; False when there is none.</summary>
        Private Function SendToWindows(title As String, fill As Action(Of IntPtr, IntPtr, Long())) As Boolean
            Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
            Dim root, parent, children As IntPtr, count As Integer, found As Boolean
            XQueryTree(display, XDefaultRootWindow(display), root, parent, children, count)
            For i As Integer = 0 To count - 1
                Dim w As IntPtr = Marshal.ReadIntPtr(children, i * IntPtr.Size), name As IntPtr
                If XFetchName(display, w, name) = 0 Then Continue For
                If Marshal.PtrToStringAnsi(name) = title Then
                    Dim ev(23) As Long
                    fill(display, w, ev)
                    XSendEvent(display, w, False, IntPtr.Zero, ev)
                    found = True
                End If
                XFree(name)
            Next
            If children <> IntPtr.Zero Then XFree(children)
            XCloseDisplay(display)
            Return found
        End Function

        ''' <summary>Sends WM_DELETE_WINDOW to the top-level windows titled title; False when there is none.</summary>
        Friend Function CloseWindow(title As String) As Boolean
            ' XClientMessageEvent: type ClientMessage (33), window, message_type, format 32, data(0).
            Return SendToWindows(title, Sub(display, w, ev)
                                            ev(0) = 33 : ev(4) = w.ToInt64() : ev(5) = XInternAtom(display, "WM_PROTOCOLS", False).ToInt64() : ev(6) = 32
                                            ev(7) = XInternAtom(display, "WM_DELETE_WINDOW", False).ToInt64()
                                        End Sub)
        End Function

        ''' <summary>Presses Enter (the accept button) in the top-level windows titled title; False when there is none.</summary>
        Friend Function PressEnter(title As String) As Boolean
            ' XKeyEvent: type KeyPress (2), window, root, same screen, and the keycode of XK_Return above state.
            Return SendToWindows(title, Sub(display, w, ev)
                                            ev(0) = 2 : ev(4) = w.ToInt64() : ev(5) = XDefaultRootWindow(display).ToInt64() : ev(11) = 1
                                            ev(10) = CLng(XKeysymToKeycode(display, New IntPtr(&HFF0D))) << 32
                                        End Sub)
        End Function
    End Module

End Namespace
