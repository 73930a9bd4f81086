' Runs a named-pipe server that takes requests from other local processes, hands them to a
' utilities form and writes a short UTF-8 text reply; the same class also sends messages to such a
' pipe as a client. StartPipe starts one listener thread per instance slot. Each listener waits
' for a connection, checks the peer through clsVerifyPeer and gives the accepted stream to its own
' reader thread, which reads one request, calls ParsePipeCommand, replies and closes. Accepted
' clients sit in m_pipeClients under TimedLock, shared by listeners, reader threads and a
' five-second watchdog timer. StopPipe sets m_StopPipe and then connects to its own pipe to wake
' waiting listeners.
Imports System.Threading
Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports System.Timers
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports TaltetraCommon.modTimeLock

Public Class clsNamedPipes
    Private Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)


    ''' <summary>
    ''' One accepted connection: the server-side stream, the thread reading it and when it was
    ''' accepted; the watchdog uses the last two to drop stale entries.
    ''' </summary>
    Public Class PipeClient
        Public stream As NamedPipeServerStream
        ''' <summary>
        ''' Set when the PipeClient is constructed, which ListenForClients does just after the
        ''' connection is accepted and the peer check passes.
        ''' </summary>
        Public connectionTime As ULong = modMain.SystemUpTime   ' time client connected
        Public ReadThread As Thread = Nothing
    End Class

    Public Delegate Sub ErrorOccuredHandler(ByVal strException As String)
    ''' <summary>
    ''' The Boolean tells handlers whether the pipe stopped because the application is exiting.
    ''' </summary>
    Public Delegate Sub PipeStoppedListeningHandler(ByVal bPipeStoppedByApplicationExit As Boolean)

    ''' <summary>
    ''' pRefTaltetraServerObject is not used here; the instance count sets both the size of
    ''' listenThreads and the maxNumberOfServerInstances given to each NamedPipeServerStream.
    ''' </summary>
    Public Sub New(ByRef pRefTaltetraServerObject As Object, ByVal pPipeInstancesToCreate As Integer)
        Log.Debug("Creating new clsNamedPipes object, instances: " & pPipeInstancesToCreate)
        m_PipeInstancesToCreate = pPipeInstancesToCreate
        ' The count is stored as an upper array bound, so ReDim below yields exactly that many
        ' slots: 4 becomes 3 and listenThreads(3) has four elements, and the pipe later allows 3 +
        ' 1 = 4 instances; 0 stays 0, giving one slot and one instance.
        If m_PipeInstancesToCreate > 0 Then m_PipeInstancesToCreate -= 1
        ReDim listenThreads(m_PipeInstancesToCreate)
        m_pipeClients = New List(Of PipeClient)()
        ' Created stopped with a 5000 ms interval; ListenForClients starts it on the first
        ' accepted client and the Elapsed handler stops it once the list is empty.
        m_TmrCheckIfClientStreamIsStuck = New Timers.Timer(5000)
    End Sub

    ''' <summary>
    ''' Each read asks for at most this many bytes; VB arrays declared with this bound hold one
    ''' extra element that is never filled.
    ''' </summary>
    Public Const BUFFER_SIZE As Integer = 65536
    ' Mono on Unix has no message mode: there pipes carry bytes, a request is what one read
    ' returns and a reply ends where the server closes its end.
    Private Shared ReadOnly PipeMode As PipeTransmissionMode = If(Environment.OSVersion.Platform = PlatformID.Unix, PipeTransmissionMode.Byte, PipeTransmissionMode.Message)
    ''' <summary>
    ''' Serialises the one-time NAMED_PIPE_READY notice in StartPipe.
    ''' </summary>
    Private ReadOnly sendMessageLock As New Object
    Private m_WindowsVersion As Integer = Environment.OSVersion.Version.Major
    Private m_pipeName As String
    Private listenThreads() As Thread
    Private m_running As Boolean
    Private m_pipeClients As List(Of PipeClient)
    ''' <summary>
    ''' Read by every listener thread after each connection and by the listener loop condition;
    ''' StopPipe sets it before waking the listeners so they exit instead of serving.
    ''' </summary>
    Private m_StopPipe As Boolean = False

    Private WithEvents m_TmrCheckIfClientStreamIsStuck As Timers.Timer
    Private m_ParsePipeLockObject As New Object
    ''' <summary>
    ''' Splits a request at the first Chr(1) into a command and its data, and dispatches on the
    ''' command. Returns "True" whenever no exception occurs, including unknown commands, a missing
    ''' separator and ENDBROADCAST, and "FALSE" if anything throws. Example: "LOCK" &amp; Chr(1)
    ''' &amp; "a" &amp; Chr(1) &amp; "b" gives lSeperator 4, lCommand "LOCK", lData "a" &amp; Chr(1)
    ''' &amp; "b" and lPipeData {"a", "b"}.
    ''' </summary>
    Private Function ParsePipeCommand(ByVal pPipeData As String) As String
        Dim lCommand As String
        Dim lSeperator As Integer
        Dim lData As String

        Dim lPipeData() As String

        Log.Debug("Processing a command")
        Try
            lCommand = ""
            lData = ""
            lSeperator = 0

            lSeperator = pPipeData.IndexOf(Chr(1))
            ' A separator at index 0 means an empty command, so it is treated like a missing
            ' separator and nothing is dispatched.
            If lSeperator > 0 Then
                lCommand = pPipeData.Substring(0, lSeperator)
                lData = pPipeData.Substring(lSeperator + 1, pPipeData.Length - lSeperator - 1)
                ' Only NETAVAILCHG uses the split fields; the form actions receive lData whole,
                ' separators included.
                lPipeData = lData.Split(Chr(1))
                Log.Debug("Command is: " & lCommand)

                Select Case lCommand
                    ' These two also set allowAppToClose before the action runs; the other form
                    ' actions leave that flag as it is.
                    Case "PRINTVIOLATIONS", "PRINTLOGS"
                        ' The form is created on first use and then reused by every later command.
                        If thisParent Is Nothing Then
                            thisParent = New frmUtilsParent
                        End If
                        thisParent.allowAppToClose = True
                        thisParent.DoAction(lCommand, lData)

                    Case "NETAVAILCHG"
                        ' CBool accepts text such as "True" or "False"; any other first field
                        ' throws and the caller gets "FALSE".
                        isNetworkAvailble = CBool(lPipeData(0))

                    Case "BEGINBROADCAST"
                        If thisParent Is Nothing Then
                            thisParent = New frmUtilsParent
                        End If
                        thisParent.DoAction(lCommand, lData)

                    ' Accepted with no action and answered "True".
                    Case "ENDBROADCAST"

                    Case "SHOWAUP"
                        If thisParent Is Nothing Then
                            thisParent = New frmUtilsParent
                        End If
                        thisParent.DoAction(lCommand, lData)

                    Case "LOCK"
                        If thisParent Is Nothing Then thisParent = New frmUtilsParent
                        thisParent.DoAction(lCommand, lData)

                    Case "UNLOCK"
                        If thisParent Is Nothing Then thisParent = New frmUtilsParent
                        thisParent.DoAction(lCommand, lData)

                    Case "RUNASUSER", "RECEIVEANDRUNASUSER"
                        If thisParent Is Nothing Then thisParent = New frmUtilsParent
                        thisParent.DoAction(lCommand, lData)


                End Select
            Else
                Log.Debug("Command Seperator not found.")
            End If

        Catch ex As Exception
            Log.Debug("Exception detected: " & ex.ToString & vbCrLf & "Stopping flag was " & m_StopPipe.ToString)
            LogError(ex)
            Return "FALSE"
        End Try

        Return "True"
    End Function
    Public Event ErrorOccured As ErrorOccuredHandler
    Public Event PipeStoppedListening As PipeStoppedListeningHandler

    ''' <summary>
    ''' Body of each listener thread. Every pass creates a fresh server instance under the shared
    ''' pipe name, so while a reader thread serves one client this thread can already wait for the
    ''' next one. Any exception ends this thread; StartPipe refills the slot on its next call
    ''' because the thread is no longer alive.
    ''' </summary>
    Private Sub ListenForClients()
        Log.Debug("New lisetner thread starting")
        Try
            Do While Not m_StopPipe
                ' Get the name of the data pipe that will be used for this client
                Log.Debug("Opening a listener")
                ' The instance limit is the same for every listener, m_PipeInstancesToCreate + 1,
                ' which matches the number of listener slots.
                Dim pipeServer = New NamedPipeServerStream(m_pipeName, PipeDirection.InOut, m_PipeInstancesToCreate + 1, PipeMode, PipeOptions.None)
                ' Wait for a connection
                pipeServer.WaitForConnection()
                Log.Debug("Got a connection")
                ' A connection that arrives after StopPipe set the flag, such as its own CLOSEPIPE
                ' wake-up, is closed without reading, and the loop condition then ends the thread.
                If m_StopPipe Then
                    Log.Debug("Stopping - closing pipe")
                    pipeServer.Close()
                Else
                    ' Only a result of 1 rejects the peer. The pipe's handle is verified; its
                    ' client's PID is looked up only for the log.
                    Dim lRetValue As Integer = TaltetraCommon.clsVerifyPeer.VerifyNamedPipePeer(pipeServer.SafePipeHandle.DangerousGetHandle.ToInt32)
                    If lRetValue = 1 Then
                        Log.Info("Attempt to connect by unauthorised peer PID: " & getNamedPipeClientProcID(pipeServer).ToString & " result: " & lRetValue)
                        pipeServer.Close()
                        Continue Do
                    End If
                    ' The peer may have gone away during verification, so a disconnected stream is
                    ' dropped here and the loop opens a new instance.
                    If pipeServer.IsConnected Then
                        Log.Debug("Passed tests - starting")
                        ' The client is added under the same lock the watchdog and reader threads
                        ' use, so the reader thread cannot remove the client before it has been
                        ' added.
                        Using _timelock = TimedLock.Lock(m_pipeClients)
                            Dim lClient As New PipeClient
                            lClient.stream = pipeServer
                            lClient.ReadThread = New Thread(AddressOf ProcessPipeMessage)
                            lClient.ReadThread.IsBackground = True
                            lClient.ReadThread.Start(lClient)
                            ' Restarting an already running timer is harmless, so each accepted
                            ' client can call this.
                            m_TmrCheckIfClientStreamIsStuck.Start()

                            m_pipeClients.Add(lClient)
                        End Using
                    End If
                End If

            Loop
        Catch ex As Exception
            Log.Debug("Exception detected: " & ex.ToString & vbCrLf & "Stopping flag was " & m_StopPipe.ToString)
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Watchdog run every five seconds on a thread-pool thread. It walks the list backwards so
    ''' RemoveAt does not shift entries still to be visited, drops null entries, and closes and
    ''' removes clients whose reader thread has ended once more than 15 units of
    ''' modMain.SystemUpTime have passed since connection. The timer stops itself when the list is
    ''' empty.
    ''' </summary>
    Private Sub m_TmrCheckIfClientStreamIsStuck_Elapsed(sender As Object, e As ElapsedEventArgs) Handles m_TmrCheckIfClientStreamIsStuck.Elapsed
        Dim sysuptimeSecs As ULong

        Log.Debug("Checking for dead streams")
        Try
            sysuptimeSecs = modMain.SystemUpTime()
            Using _timelock = TimedLock.Lock(m_pipeClients)
                If m_pipeClients.Count = 0 Then
                    m_TmrCheckIfClientStreamIsStuck.Stop()
                    Exit Sub
                End If

                For lLoop As Integer = m_pipeClients.Count - 1 To 0 Step -1
                    If m_pipeClients.Item(lLoop) Is Nothing Then
                        m_pipeClients.RemoveAt(lLoop)
                    Else
                        ' Both conditions must hold: a young client whose thread already finished
                        ' is left for its own thread to remove, and a live thread is never touched
                        ' whatever its age.
                        If (sysuptimeSecs - m_pipeClients.Item(lLoop).connectionTime) > 15 AndAlso m_pipeClients(lLoop).ReadThread.IsAlive = False Then
                            ' something went wrong
                            Try
                                m_pipeClients.Item(lLoop).stream.Close()
                                m_pipeClients.RemoveAt(lLoop)
                            Catch ex As Exception
                                Log.Debug("Exception detected: " & ex.ToString & vbCrLf & "Stopping flag was " & m_StopPipe.ToString)
                                LogError(ex)
                            End Try
                        End If
                    End If
                Next lLoop
            End Using
        Catch ex As Exception
            Log.Debug("Exception detected: " & ex.ToString & vbCrLf & "Stopping flag was " & m_StopPipe.ToString)
            LogError(ex)
        End Try
    End Sub

    <System.Runtime.InteropServices.DllImport("kernel32", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
    Private Shared Function GetNamedPipeClientProcessId(ByVal hNamedPipe As Integer, ByRef lpPID As UInteger) As Integer
    End Function

    ''' <summary>
    ''' Looks up the process id of the client at the other end of the pipe, for logging only; the
    ''' Win32 call returns nonzero on success, otherwise 0 is returned.
    ''' </summary>
    Private Function getNamedPipeClientProcID(ByVal pipeServer As NamedPipeServerStream) As UInteger
        Dim lPID As UInteger
        Dim lrtn As Integer
        lrtn = GetNamedPipeClientProcessId(pipeServer.SafePipeHandle.DangerousGetHandle, lPID)
        If lrtn Then Return lPID Else Return 0
    End Function

    Public ReadOnly Property PipeThreadAlive As Boolean
        'is any thread listening
        Get
            If NumberOfThreadsListening() > 0 Then Return True Else Return False
        End Get
    End Property

    ''' <summary>
    ''' Counts slots that hold a thread that is still alive; never-started slots are Nothing and
    ''' ended threads are skipped, so the result is between 0 and the slot count.
    ''' </summary>
    Private Function NumberOfThreadsListening() As Integer
        Dim lcount As Integer = 0
        For lLoopThreads As Integer = 0 To listenThreads.Length - 1
            If listenThreads(lLoopThreads) IsNot Nothing AndAlso listenThreads(lLoopThreads).IsAlive Then
                lcount += 1
            End If
        Next
        Return lcount
    End Function

    Public ReadOnly Property PipeThreadActive As String
        'is any thread listening
        Get
            If NumberOfThreadsListening() > 0 Then Return "Active: True" Else Return "Active: False"
        End Get
    End Property
    Public ReadOnly Property Running As Boolean
        Get
            Return m_running
        End Get
    End Property
    ''' <summary>
    ''' Passes the exception text to ErrorOccured handlers; an exception thrown by a handler is
    ''' swallowed so that reporting from inside a Catch cannot throw again.
    ''' </summary>
    Private Sub LogError(ByVal pException As Exception)
        Try
            RaiseEvent ErrorOccured(pException.ToString)
        Catch ex As Exception
            'Can't do much then!
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless StartPipe has started at least one listener. Listeners are blocked in
    ''' WaitForConnection and only see m_StopPipe after a connection arrives, so the loop keeps
    ''' sending CLOSEPIPE to its own pipe until none is alive.
    ''' </summary>
    Public Sub StopPipe()
        Log.Debug("Stopping pipe server")

        If m_running Then
            Dim i As Integer
            i = 0
            m_StopPipe = True
            Try
                ' loop until the threads stop listening
                While NumberOfThreadsListening() <> 0
                    ' Without waiting for a reply the call only starts a sender thread and returns
                    ' "", so each pass is cheap; the text itself is never parsed because the
                    ' listener closes the stream first.
                    SendMessageToPipeServer(m_pipeName, "CLOSEPIPE", False)
                    Thread.Sleep(10)
                    i += 1
                    ' Bounded at 101 passes of about 10 ms each, so a listener that never wakes
                    ' cannot keep StopPipe from returning.
                    If i > 100 Then
                        Exit While
                    End If
                End While
            Catch ex As Exception
                Log.Debug("Exception detected: " & ex.ToString & vbCrLf & "Stopping flag was " & m_StopPipe.ToString)
                LogError(ex)
            End Try

            Try
                ' Works on a snapshot because reader threads remove themselves from m_pipeClients
                ' while this loop runs.
                For Each client In m_pipeClients.ToArray()
                    Try
                        client.stream.Close()
                        client.stream.Dispose()
                        Thread.Sleep(50)
                        ' The short sleep gives the reader thread a chance to end once its stream
                        ' is closed; Abort is used only if it is still alive afterwards.
                        If client.ReadThread IsNot Nothing AndAlso client.ReadThread.IsAlive Then client.ReadThread.Abort()
                    Catch ex As Exception
                        Log.Debug("Exception detected: " & ex.ToString & vbCrLf & "Stopping flag was " & m_StopPipe.ToString)
                        LogError(ex)
                    End Try
                Next
                m_running = False
            Catch ex As Exception
                Log.Debug("Exception detected: " & ex.ToString & vbCrLf & "Stopping flag was " & m_StopPipe.ToString)
                LogError(ex)
            End Try

        End If
    End Sub

    Private m_AlreadyStartingPipe As Boolean = False
    ''' <summary>
    ''' Starts a listener thread in every slot that is empty or holds an ended thread, so calling it
    ''' again after some listeners died restarts only those. If every slot is alive it returns at
    ''' once.
    ''' </summary>
    Public Sub StartPipe(ByVal pPipeName As String)

        Log.Debug("Starting pipe server")
        Dim ThreadStarted As Boolean

        Try
            ' Guards against a second call starting threads while this one is still running; the
            ' flag is cleared on every path, including the early return and after an exception.
            If m_AlreadyStartingPipe Then Exit Sub
            m_AlreadyStartingPipe = True

            m_pipeName = pPipeName
            If NumberOfThreadsListening() = listenThreads.Length Then
                m_AlreadyStartingPipe = False
                Exit Sub
            End If
            ' Cleared before any thread starts; a listener started while the flag was still True
            ' would leave its loop at once.
            m_StopPipe = False

            ThreadStarted = True
            For counter As Integer = 0 To listenThreads.Length - 1
                ThreadStarted = True
                If listenThreads(counter) Is Nothing Then
                    ThreadStarted = False
                ElseIf listenThreads(counter).IsAlive = False Then
                    ThreadStarted = False
                End If

                If Not ThreadStarted Then
                    listenThreads(counter) = New Thread(AddressOf ListenForClients)
                    listenThreads(counter).IsBackground = True
                    listenThreads(counter).Start()
                    m_running = True
                End If
            Next

            ' When the shared messageId holds a value other than -1, NAMED_PIPE_READY with that id
            ' is sent to the IMPERONPC pipe for this process's session through myNamedPipe, and
            ' the id is reset to -1 so it goes out only once.
            SyncLock sendMessageLock
                If messageId > -1 Then
                    Dim lstr As String
                    lstr = "NAMED_PIPE_READY" & Chr(1) & Chr(2) & messageId
                    myNamedPipe.SendMessageToPipeServer(("IMPERONPC" & Process.GetCurrentProcess.SessionId()), lstr, False)
                    messageId = -1
                End If
            End SyncLock

        Catch ex As Exception
            Log.Debug("Exception detected: " & ex.ToString & vbCrLf & "Stopping flag was " & m_StopPipe.ToString)
            LogError(ex)
        End Try
        m_AlreadyStartingPipe = False
    End Sub

    Private m_PipeInstancesToCreate As Integer = 0


    ''' <summary>
    ''' Body of each reader thread: reads one request from the client, parses it, writes the reply
    ''' and closes the stream, then removes the client from m_pipeClients. An empty read, such as a
    ''' client that connected and closed without writing, gets no reply.
    ''' </summary>
    Private Sub ProcessPipeMessage(ByVal clientObj As Object)
        Log.Debug("Processing Message")
        Dim client As PipeClient
        Dim strOutput As String
        Dim bRead As Integer
        Dim bReadTotal As Integer
        Dim lPipedata(-1) As Byte

        client = Nothing
        Try

            client = CType(clientObj, PipeClient)
            Dim data(BUFFER_SIZE) As Byte   ' Data array

            Try
                'old scool code didn't use the ismessagecomplete within the while loop
                'tried that and it sometimes didn't read the full message
                bRead = client.stream.Read(data, 0, BUFFER_SIZE)
                ' Appends the bytes just read to lPipedata; starting from an empty array, the
                ' first read of n bytes gives an array of length n.
                bReadTotal = lPipedata.Length
                System.Array.Resize(lPipedata, bReadTotal + bRead)
                System.Array.Copy(data, 0, lPipedata, bReadTotal, bRead)
                ' In message mode further reads continue until the whole message is in; in byte
                ' mode the first read alone is the request.
                While PipeMode = PipeTransmissionMode.Message AndAlso client.stream.IsMessageComplete = False
                    bRead = client.stream.Read(data, 0, BUFFER_SIZE)
                    bReadTotal = lPipedata.Length
                    System.Array.Resize(lPipedata, bReadTotal + bRead)
                    System.Array.Copy(data, 0, lPipedata, bReadTotal, bRead)
                End While
                If lPipedata.Length > 0 Then
                    strOutput = ParsePipeCommand(Encoding.UTF8.GetString(lPipedata))
                    If strOutput.Length > 0 Then
                        Log.Debug("Sending reply to client")
                        SendMessageBackToClient(strOutput, client)
                    Else
                        Log.Debug("No reply to send back to client")
                        SendMessageBackToClient("True", client)
                    End If
                End If
            Catch ex As Exception
                Log.Debug("Exception detected: " & ex.ToString & vbCrLf & "Stopping flag was " & m_StopPipe.ToString)
            Finally
                ' Closing the server end is what ends the reply for a byte-mode client, whose
                ' CopyTo reads until the pipe closes.
                client.stream.Close()
            End Try
        Catch ex As Exception
            Log.Debug("Exception detected: " & ex.ToString & vbCrLf & "Stopping flag was " & m_StopPipe.ToString)
            Try
                client.stream.Close()
            Catch ex3 As Exception
                Log.Debug("Exception detected: " & ex.ToString & vbCrLf & "Stopping flag was " & m_StopPipe.ToString)
            End Try
        End Try
        Try
            ' Runs whether or not reading succeeded, so a finished client leaves the list even
            ' after an error; the watchdog only catches entries this step missed.
            Using _timelock = TimedLock.Lock(m_pipeClients)
                m_pipeClients.Remove(client)
            End Using
        Catch ex As Exception
            Log.Debug("Exception detected: " & ex.ToString & vbCrLf & "Stopping flag was " & m_StopPipe.ToString)
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the UTF-8 bytes of the reply in one call; failures are logged and reported, not
    ''' thrown.
    ''' </summary>
    Private Sub SendMessageBackToClient(ByVal message As String, ByVal Client As PipeClient)
        Try
            Dim data() As Byte = Encoding.UTF8.GetBytes(message)
            Client.stream.Write(data, 0, data.Length)
        Catch ex As Exception
            Log.Debug("Exception detected: " & ex.ToString & vbCrLf & "Stopping flag was " & m_StopPipe.ToString)
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends pMessage to the named pipe on a separate thread so a stuck connection cannot block the
    ''' caller. With pWaitForResponse the call waits up to 15 seconds and returns the reply, or ""
    ''' on timeout or failure; without it, it returns "" right after the thread starts.
    ''' </summary>
    Public Function SendMessageToPipeServer(ByVal pPipeName As String, ByVal pMessage As String, ByVal pWaitForResponse As Boolean) As String
        Dim lReply As String

        Log.Debug("In SendMessageToPipeServer")
        lReply = ""
        Try
            ' Shared with the worker thread: index 0 pipe name, 1 message, 2 wait flag, 3 reply
            ' slot that the worker fills in.
            Dim params As New List(Of Object)

            'don't let this end up running out of control
            'close the pipe if it gets stuck and/or wait for 15 seconds for a reply
            Using _timelock = TimedLock.Lock(m_SendMessageToServerLockObject, 10)
                params.Add(pPipeName)
                params.Add(pMessage)
                params.Add(pWaitForResponse)
                params.Add("")
                Dim lThread As New Thread(AddressOf SendMessageToPipeServerThread)
                lThread.Name = "SendMessageToPipeServerThread"
                lThread.IsBackground = True
                lThread.Start(params)
                ' The reply is read only if the thread ended within the wait; a thread still
                ' running after 15 seconds is left to finish alone and its reply is lost.
                If pWaitForResponse AndAlso lThread.Join(15000) Then
                    lReply = CStr(params(3))
                End If
            End Using

        Catch ex As Exception
            Log.Debug("Exception detected: " & ex.ToString & vbCrLf & "Stopping flag was " & m_StopPipe.ToString)
            LogError(ex)
        End Try
        Return lReply
    End Function

    Private m_SendMessageToServerLockObject As New Object
    ''' <summary>
    ''' Worker for SendMessageToPipeServer: connects to the local pipe, writes the UTF-8 message,
    ''' reads the whole reply and stores it in params(3).
    ''' </summary>
    Private Sub SendMessageToPipeServerThread(ByVal pThreadObject As Object)
        Dim lPipeName As String
        Dim lMessage As String

        Log.Debug("starting SendMessageToPipeServerThread")
        Try
            Dim params As List(Of Object)
            params = pThreadObject
            lPipeName = params(0)
            lMessage = params(1)
            Dim lWaitForresponse As Boolean = params(2)

            ' The reply slot is cleared first so that a failed send leaves "" rather than an
            ' earlier reply.
            params(3) = ""
            Log.Debug("Creating pipe named: " & lPipeName)
            ' In byte mode the client is built from a PipeDirection; in message mode it is built
            ' from PipeAccessRights.ReadWrite, and ReadMode is then set to message once connected.
            Dim pipeClient As NamedPipeClientStream = If(PipeMode = PipeTransmissionMode.Byte, New NamedPipeClientStream(".", lPipeName, PipeDirection.InOut, PipeOptions.None, System.Security.Principal.TokenImpersonationLevel.None, HandleInheritability.None), New NamedPipeClientStream(".", lPipeName, PipeAccessRights.ReadWrite, PipeOptions.None, System.Security.Principal.TokenImpersonationLevel.None, HandleInheritability.None))
            Log.Debug("Created pipe, connecting now.")
            ' Waits up to 10000 ms for a free server instance; a timeout throws, which the Catch
            ' below logs and reports, leaving the reply slot "".
            pipeClient.Connect(10000)
            Log.Debug("Connect finished status: " & pipeClient.IsConnected.ToString)
            If Not pipeClient.IsConnected Then
                Log.Debug("Connected to remote server")
                Exit Sub
            End If

            ' Without message read mode IsMessageComplete cannot be used to find the end of the
            ' reply.
            If PipeMode = PipeTransmissionMode.Message Then pipeClient.ReadMode = PipeTransmissionMode.Message
            Dim data() As Byte = Encoding.UTF8.GetBytes(lMessage)
            pipeClient.Write(data, 0, data.Length)
            'writing first bit of data to the pipe causes it to raise an event on the server code and so get things running

            Dim dataResponse(BUFFER_SIZE) As Byte
            Dim dataFull(-1) As Byte
            If PipeMode = PipeTransmissionMode.Byte Then
                Using lReply As New MemoryStream
                    ' The server closes its end after replying, so CopyTo returns once the whole
                    ' reply has arrived.
                    pipeClient.CopyTo(lReply)
                    dataFull = lReply.ToArray
                End Using
            Else
            Dim bRead As Integer = pipeClient.Read(dataResponse, 0, 0)
            ' Appends each chunk to dataFull until the message is complete; a 5-byte chunk after 3
            ' bytes already held grows dataFull to 8.
            While pipeClient.IsMessageComplete = False
                bRead = pipeClient.Read(dataResponse, 0, BUFFER_SIZE)
                System.Array.Resize(dataResponse, bRead)
                Dim lsize = dataFull.Length
                System.Array.Resize(dataFull, lsize + bRead)
                dataResponse.CopyTo(dataFull, lsize)
            End While
            End If
            ' An empty reply leaves the slot at "", the same as a failed send.
            If dataFull.Length > 0 Then
                params(3) = Encoding.UTF8.GetString(dataFull)
            End If
        Catch ex As Exception
            Log.Debug("Exception detected: " & ex.ToString & vbCrLf & "Stopping flag was " & m_StopPipe.ToString)
            LogError(ex)
        End Try
    End Sub
End Class
