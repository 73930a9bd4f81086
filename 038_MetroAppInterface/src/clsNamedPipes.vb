Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports TaltetraCommon.modTimeLock
Imports ApplicationDataDLL
Imports TaltetraCommon


Public Class clsNamedPipes

    ''' <summary>
    ''' Raised by LogError with the exception's full text; handlers run on whichever thread hit the
    ''' error, often a background listener, reader or sender thread.
    ''' </summary>
    Public Event ErrorOccured(ByVal strException As String)
    ''' <summary>
    ''' Raised once by each listener thread as it leaves ListenForClients; the argument is True when
    ''' StopPipe set m_StopPipe, and False when pipe creation, connection or an exception ended the
    ''' loop.
    ''' </summary>
    Public Event PipeStoppedListening(ByVal bPipeStoppedByApplicationExit As Boolean)

    Private Const SECURITY_DESCRIPTOR_REVISION As Integer = (1)
    Private Const SECURITY_DESCRIPTOR_MIN_LENGTH As Integer = (20)
    Private Const GPTR As Long = &H40

    Private Const PIPE_ACCESS_DUPLEX As Short = 3

    Private Const PIPE_READMODE_MESSAGE As Short = &H2

    Private Const PIPE_TYPE_MESSAGE As Short = &H4
    Private Const PIPE_WAIT As Short = &H0
    Private Const FILE_FLAG_WRITE_THROUGH As Int32 = &H80000000
    Private Const PIPE_REJECT_REMOTE_CLIENTS = &H8

    Private Const GENERIC_READ = &H80000000
    Private Const GENERIC_WRITE = &H40000000
    Private Const OPEN_EXISTING = 3
    Private Const FILE_SHARE_READ = &H1
    Private Const FILE_SHARE_WRITE = &H2
    Private Const FILE_ATTRIBUTE_NORMAL = &H80
    Private Const FILE_FLAG_NO_BUFFERING = &H20000000

    ''' <summary>
    ''' Handles are kept as Integer, so the -1 returned by CreateNamedPipe and CreateFile on failure
    ''' is compared directly against this value.
    ''' </summary>
    Private Const INVALID_HANDLE_VALUE = -1
    Private Const ERROR_PIPE_BUSY = 231
    Private Const ERROR_PIPE_CONNECTED = 535
    Private Const ERROR_FILE_NOT_FOUND = 2

    Private Structure SECURITY_ATTRIBUTES
        Public nLength As Int32
        Public lpSecurityDescriptor As IntPtr
        Public bInheritHandle As Int32
    End Structure

    Private m_WindowsVersion As Integer = Environment.OSVersion.Version.Major

    Private Declare Auto Function ConvertStringSecurityDescriptorToSecurityDescriptor Lib "ADVAPI32.dll" ( _
                       ByVal StringSecurityDescriptor As String, _
                       ByVal StringSDRevision As Integer, _
                       ByRef SecurityDescriptor As IntPtr, _
                       ByRef SecurityDescriptorSize As Integer) As Integer

    Private Declare Function InitializeSecurityDescriptor Lib "advapi32.dll" ( _
          ByVal pSecurityDescriptor As Integer, _
          ByVal dwRevision As Integer) As Integer

    Private Declare Function SetSecurityDescriptorDacl Lib "advapi32.dll" ( _
             ByVal pSecurityDescriptor As Integer, _
             ByVal bDaclPresent As Boolean, _
             ByVal pDacl As Integer, _
             ByVal bDaclDefaulted As Boolean) As Integer

    Private Declare Function GlobalAlloc Lib "kernel32" ( _
            ByVal wFlags As Integer, _
            ByVal dwBytes As Integer) As Integer

    Private Declare Function GlobalFree Lib "kernel32" (ByVal hMem As Integer) As Integer

    Private Declare Function CreateNamedPipe Lib "kernel32" Alias "CreateNamedPipeA" ( _
                   ByVal lpName As String, _
                   ByVal dwOpenMode As Integer, _
                   ByVal dwPipeMode As Integer, _
                   ByVal nMaxInstances As Integer, _
                   ByVal nOutBufferSize As Integer, _
                   ByVal nInBufferSize As Integer, _
                   ByVal nDefaultTimeOut As Integer, _
                   ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES) As Integer

    Private Declare Function ConnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As Integer, ByVal lpOverlapped As Integer) As Integer

    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    Private Declare Function WriteFile Lib "kernel32" ( _
                  ByVal hFile As Integer, _
                  ByRef lpBuffer As Byte, _
                  ByVal nNumberOfBytesToWrite As Integer, _
                  ByRef lpNumberOfBytesWritten As Integer, _
                  ByVal lpOverlapped As Integer) As Integer

    Private Declare Function ReadFile Lib "kernel32" ( _
                   ByVal hFile As Integer, _
                   ByRef lpBuffer As Byte, _
                   ByVal nNumberOfBytesToRead As Integer, _
                   ByRef lpNumberOfBytesRead As Integer, _
                   ByVal lpOverlapped As Integer) As Integer

    Private Declare Function FlushFileBuffers Lib "kernel32" (ByVal hFile As Integer) As Integer

    Private Declare Function DisconnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As Integer) As Integer

    Private Declare Function CallNamedPipe Lib "kernel32" Alias "CallNamedPipeA" ( _
                            ByVal lpNamedPipeName As String, _
                            ByRef lpInBuffer As Byte, _
                            ByVal nInBufferSize As Integer, _
                            ByRef lpOutBuffer As Byte, _
                            ByVal nOutBufferSize As Integer, _
                            ByRef lpBytesRead As Integer, _
                            ByVal nTimeOut As Integer) As Integer

    Private Declare Function TransactNamedPipe Lib "kernel32" ( _
                            ByVal hFile As Integer, _
                            ByRef lpInBuffer As Byte, _
                            ByVal nInBufferSize As Integer, _
                            ByRef lpOutBuffer As Byte, _
                            ByVal nOutBufferSize As Integer, _
                            ByRef lpBytesRead As Integer, _
                            ByVal lpOverlapped As Integer) As Integer

    Private Declare Function SetNamedPipeHandleState Lib "kernel32" ( _
                           ByVal lpNamedPipeName As Integer, _
                           ByRef lpMode As Integer, _
                           ByVal lpMaxCollectionCount As Integer, _
                           ByVal lpCollectDataTimeout As Integer) As Integer

    Private Declare Function WaitNamedPipe Lib "kernel32.dll" Alias "WaitNamedPipeA" ( _
                           ByVal lpNamedPipeName As String, _
                           ByVal nTimeOut As Integer) As Integer

    Private Declare Auto Function CreateFile Lib "kernel32.dll" ( _
                           ByVal lpFileName As String, _
                           ByVal dwDesiredAccess As Integer, _
                           ByVal dwShareMode As Integer, _
                           ByVal lpSecurityAttributes As IntPtr, _
                           ByVal dwCreationDisposition As Integer, _
                           ByVal dwFlagsAndAttributes As Integer, _
                           ByVal hTemplateFile As IntPtr) As Integer

    Public Declare Function QueryPerformanceCounter Lib "Kernel32" (ByRef X As ULong) As Integer
    Public Declare Function QueryPerformanceFrequency Lib "Kernel32" (ByRef X As ULong) As Integer


    ''' <summary>
    ''' Tracks one connected client: the server-side pipe handle, the thread that reads its single
    ''' request, and when it connected, so the stuck-stream timer can prune finished entries.
    ''' </summary>
    Public Class PipeClient
        Public sessionID As Integer = -1
        Public handle As Integer = -1
        ''' <summary>
        ''' Set when the object is constructed, in whole seconds from the performance counter;
        ''' ListenForClients builds the object right after ConnectNamedPipe returns, so this is
        ''' close to the connection time.
        ''' </summary>
        Public connectionTime As ULong = SystemUpTime()
        Public ReadThread As Thread = Nothing

        ''' <summary>
        ''' Divides the performance counter by its frequency to get seconds; the Double result is
        ''' rounded back to ULong, and any exception (such as a zero frequency making the conversion
        ''' overflow) yields 0.
        ''' </summary>
        Public Function SystemUpTime() As ULong
            Try
                Dim pUpTime, pFrequency As ULong

                QueryPerformanceCounter(pUpTime)
                QueryPerformanceFrequency(pFrequency)

                Return pUpTime / pFrequency

            Catch ex As Exception
                Return 0UL
            End Try
        End Function

        Public Declare Function QueryPerformanceCounter Lib "Kernel32" (ByRef X As ULong) As Integer
        Public Declare Function QueryPerformanceFrequency Lib "Kernel32" (ByRef X As ULong) As Integer
    End Class

    ''' <summary>
    ''' Serves as the pipe's in and out buffer size, the per-call read size, and the threshold that
    ''' decides whether a read was a partial chunk (65,536 bytes means more may follow).
    ''' </summary>
    Public Const BUFFER_SIZE As Integer = 65536

    Private m_pipeName As String

    ''' <summary>
    ''' One slot per listener thread; the constructor sizes it, and StartPipe fills or replaces
    ''' slots whose thread is missing or dead.
    ''' </summary>
    Private listenThreads() As Thread
    Private m_running As Boolean

    Private m_pipeClients As List(Of PipeClient)
    ''' <summary>
    ''' Checked by each listener after a client connects; StopPipe sets it and then connects dummy
    ''' clients so that blocked listeners wake up, see it, and exit.
    ''' </summary>
    Private m_StopPipe As Boolean = False
    ''' <summary>
    ''' Runs every 5 seconds to drop finished client entries; it is started when a client is added
    ''' and stops itself once the list is empty.
    ''' </summary>
    Private WithEvents m_TmrCheckIfClientStreamIsStuck As System.Timers.Timer

    ''' <summary>
    ''' Turns a raw request into an action and a reply string: it returns "True" whenever no
    ''' exception occurs, including unknown commands or text without a separator, and "FALSE" when
    ''' an exception is thrown.
    ''' </summary>
    Private Function ParsePipeCommand(ByVal pPipeData As String) As String
        Try
            Dim pCommand As String = ""
            Dim pFirstCharOfOneInPipeData As Integer = 0

            ' The received text goes through ConvertStringFromBase64String before any separator is
            ' searched for, so Chr(1) is looked for in the converted text.
            pPipeData = ConvertStringFromBase64String(pPipeData)

            ' The command is everything before the first Chr(1) and the parameters are the
            ' Chr(1)-separated pieces after it; e.g. "LAUNCH" & Chr(1) & "X" gives command
            ' "LAUNCH" and pParams(0) = "X".
            pFirstCharOfOneInPipeData = pPipeData.IndexOf(Chr(1))
            If pFirstCharOfOneInPipeData < 0 Then
                LogToFile("No chr(1) so ignoring", "C:\MetroAppDebugOut.txt")
            End If
            ' An index of 0 (separator as first character, empty command) is skipped just like a
            ' missing separator, so nothing runs and "True" is still returned.
            If pFirstCharOfOneInPipeData > 0 Then
                pCommand = pPipeData.Substring(0, pFirstCharOfOneInPipeData)
                Dim pParams() As String = pPipeData.Substring(pFirstCharOfOneInPipeData + 1, pPipeData.Length - pFirstCharOfOneInPipeData - 1).Split(Chr(1))
                Select Case pCommand
                    Case "BLOCKLIST"
                        Dim blockStatus As MetroBlockStatus
                        ' Only the first parameter is used; it must hold XML that
                        ' clsXMLSerialise.DeSerialise can turn into a MetroBlockStatus, and a
                        ' Nothing result is logged instead of applied.
                        blockStatus = clsXMLSerialise.DeSerialise(pParams(0), GetType(MetroBlockStatus))
                        If blockStatus Is Nothing Then
                            LogToFile("Blocks is nothing", "C:\MetroAppDebugOut.txt")
                        Else
                            Form1.PackageDiscovery.updateBlocks(blockStatus)
                        End If

                    Case "LAUNCH"
                        ' Passes the first parameter to the package discovery object with the
                        ' LAUNCH action; command names are matched case-sensitively and anything
                        ' else falls through with no action.
                        Form1.PackageDiscovery.PerformActionOnMetroApp(pParams(0), MetroPackage.AppAction.LAUNCH)
                End Select

            End If

            Return "True"
        Catch ex As Exception
            LogToFile(ex.ToString, "C:\MetroAppDebugOut.txt")
            Return "FALSE"
        End Try

    End Function


    Private m_ParsePipeLockObject As Object = New Object()

    Private m_PipeInstancesToCreate As Integer = 0
    Private m_AlreadyStartingPipe As Boolean = False

    ''' <summary>
    ''' The instance count is reduced by one because ReDim takes an upper bound, not a length: 3
    ''' requested gives ReDim listenThreads(2), which is three slots, while 0 gives ReDim(0), which
    ''' is still one slot.
    ''' </summary>
    Public Sub New(ByRef pRefTaltetraServerObject As Object, ByVal pPipeInstancesToCreate As Integer)
        m_PipeInstancesToCreate = pPipeInstancesToCreate
        If (pPipeInstancesToCreate > 0) Then
            m_PipeInstancesToCreate -= 1
        End If
        ReDim listenThreads(m_PipeInstancesToCreate)
        m_pipeClients = New List(Of PipeClient)
        ' Created with a 5,000 ms interval but not started here; ListenForClients starts it when
        ' the first client arrives.
        m_TmrCheckIfClientStreamIsStuck = New System.Timers.Timer(5000)
    End Sub

    ''' <summary>
    ''' Body of each listener thread: it creates a fresh pipe instance per client, blocks until one
    ''' connects, hands the handle to a new reader thread, and loops until creation or connection
    ''' fails or a stop is requested.
    ''' </summary>
    Private Sub ListenForClients()
        Dim pHandle As Integer = INVALID_HANDLE_VALUE
        Try

            Dim pOpenMode As Integer = PIPE_ACCESS_DUPLEX Or FILE_FLAG_WRITE_THROUGH
            ' Message type and message read mode keep each client request as one unit, PIPE_WAIT
            ' makes ConnectNamedPipe block, and remote clients are rejected.
            Dim pPipeMode As Integer = PIPE_TYPE_MESSAGE Or PIPE_READMODE_MESSAGE Or PIPE_WAIT Or PIPE_REJECT_REMOTE_CLIENTS


            Do While True
                ' 255 allows unlimited instances, so several listener threads can each hold an
                ' instance of the same name; the 500 ms value is the default wait time clients get
                ' from WaitNamedPipe.
                pHandle = CreateNamedPipe(m_pipeName, pOpenMode, pPipeMode, 255, BUFFER_SIZE, BUFFER_SIZE, 500, Nothing)
                If pHandle = INVALID_HANDLE_VALUE Then
                    Exit Do
                End If

                Dim pResult As Integer = ConnectNamedPipe(pHandle, 0)
                Dim pErrorCode As Integer = Marshal.GetLastWin32Error()
                Dim pConnected As Boolean = False

                ' A zero result with ERROR_PIPE_CONNECTED means a client connected between
                ' CreateNamedPipe and ConnectNamedPipe, which is still a valid connection; any
                ' other error closes the handle and ends this listener.
                If pResult = 0 Then
                    If pErrorCode = ERROR_PIPE_CONNECTED Then
                        pConnected = True
                    Else
                        pConnected = False
                    End If
                Else
                    pConnected = True
                End If

                If (pConnected = False) Then
                    CloseHandle(pHandle)
                    pHandle = INVALID_HANDLE_VALUE
                    Exit Do
                End If

                ' Checked only after a connection, because ConnectNamedPipe blocks; the dummy
                ' connection made by StopPipe is closed here instead of being processed.
                If m_StopPipe Then
                    CloseHandle(pHandle)
                    pHandle = INVALID_HANDLE_VALUE
                    Exit Do
                End If

                ' The client is created and added under the same TimedLock on m_pipeClients that
                ' the reader thread uses to remove it and the timer uses to prune it.
                Using pTimedLock As TimedLock = TimedLock.Lock(m_pipeClients)
                    Dim pClient As New PipeClient
                    pClient.handle = pHandle
                    pClient.ReadThread = New Thread(AddressOf ProcessPipeMessage)
                    pClient.ReadThread.IsBackground = True
                    ' The reader thread receives the PipeClient itself, so it owns the handle and
                    ' closes it when its single request has been answered.
                    pClient.ReadThread.Start(pClient)
                    m_TmrCheckIfClientStreamIsStuck.Start()
                    m_pipeClients.Add(pClient)
                End Using

            Loop
        Catch ex As Exception
            LogError(ex)
        End Try

        Try
            ' Raised outside the loop's Try so it fires on every exit path; exceptions from
            ' handlers are swallowed so the thread ends quietly.
            RaiseEvent PipeStoppedListening(m_StopPipe)
        Catch
        End Try

    End Sub

    Public Function SystemUpTime() As ULong
        Try
            Dim pUpTime, pFrequency As ULong

            QueryPerformanceCounter(pUpTime)
            QueryPerformanceFrequency(pFrequency)

            Return pUpTime / pFrequency

        Catch ex As Exception
            Return 0UL
        End Try
    End Function


    ''' <summary>
    ''' Removes client entries that are Nothing, or that are more than 15 seconds old and whose
    ''' reader thread has finished; live readers are never removed here, whatever their age.
    ''' </summary>
    Private Sub m_TmrCheckIfClientStreamIsStuck_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_TmrCheckIfClientStreamIsStuck.Elapsed

        Try
            Dim pSystemUpTime As ULong = SystemUpTime()

            Using pTimedLock As TimedLock = TimedLock.Lock(m_pipeClients)
                If m_pipeClients.Count = 0 Then
                    m_TmrCheckIfClientStreamIsStuck.Stop()
                    Exit Sub
                End If
                ' Walks the list backwards so RemoveAt does not shift entries that have not been
                ' visited yet.
                For i = m_pipeClients.Count - 1 To 0 Step -1
                    If m_pipeClients.Item(i) Is Nothing Then
                        m_pipeClients.RemoveAt(i)
                    Else
                        ' Clamps a connection time that is ahead of the current reading; otherwise
                        ' the unsigned subtraction below would go negative and throw an overflow.
                        If m_pipeClients.Item(i).connectionTime > pSystemUpTime Then
                            m_pipeClients.Item(i).connectionTime = pSystemUpTime
                        End If
                        ' For example, a client that connected at 100 s is checked at 117 s: 17 >
                        ' 15, so it is dropped if its ReadThread is no longer alive.
                        If pSystemUpTime - m_pipeClients.Item(i).connectionTime > 15 Then
                            If m_pipeClients.Item(i).ReadThread.IsAlive = False Then
                                Try
                                    m_pipeClients.RemoveAt(i)
                                Catch ex As Exception
                                End Try
                            End If

                        End If

                    End If

                Next

            End Using

        Catch ex As Exception
        End Try

    End Sub
    Public ReadOnly Property PipeThreadAlive() As Boolean
        Get
            If NumberOfThreadsListening() > 0 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Counts slots holding a thread that is still alive; empty slots and finished threads are not
    ''' counted.
    ''' </summary>
    Private Function NumberOfThreadsListening() As Integer
        Dim pTotal As Integer = 0
        For i = 0 To listenThreads.Length - 1
            If listenThreads(i) Is Nothing = False Then
                If listenThreads(i).IsAlive Then
                    pTotal += 1
                End If
            End If
        Next
        Return pTotal
    End Function

    Public ReadOnly Property PipeThreadActive() As String
        Get
            If NumberOfThreadsListening() > 0 Then
                Return "Active: True"
            Else
                Return "Active: False"
            End If
        End Get
    End Property

    Public ReadOnly Property Running() As Boolean
        Get
            Return m_running
        End Get
    End Property

    Private Sub LogError(pException As Exception)
        Try
            RaiseEvent ErrorOccured(pException.ToString)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless a StartPipe call actually started a thread; it first wakes and ends the
    ''' listeners, then closes every client handle and aborts any reader still running.
    ''' </summary>
    Public Sub StopPipe()
        If m_running = False Then Exit Sub

        Dim pCount As Integer = 0
        m_StopPipe = True
        Try
            ' Each empty-message send only opens and closes a client connection, which unblocks
            ' one listener's ConnectNamedPipe so it sees m_StopPipe and exits; this repeats about
            ' every 10 ms and gives up after 101 tries even if listeners remain.
            While NumberOfThreadsListening() <> 0
                SendMessageToPipeServer(m_pipeName, "", False)
                Threading.Thread.Sleep(10)
                pCount += 1
                If (pCount > 100) Then
                    Exit While
                End If
            End While
        Catch ex As Exception

        End Try

        Try
            ' Iterates over a snapshot because reader threads remove themselves from m_pipeClients
            ' while this loop runs.
            For Each pClient In m_pipeClients.ToArray()
                Try
                    ' The handle field is passed ByRef and reset to -1 once it closes, so a
                    ' reader's own later CloseThisHandle call on the same client skips it.
                    CloseThisHandle(pClient.handle, True, True)
                    Threading.Thread.Sleep(50)
                    If (pClient.ReadThread IsNot Nothing) Then
                        If pClient.ReadThread.IsAlive Then
                            pClient.ReadThread.Abort()
                        End If
                    End If
                Catch ex As Exception
                End Try

            Next
            ' Set only when the cleanup loop finishes without an outer exception, so Running can
            ' stay True after a failed stop.
            m_running = False
        Catch ex As Exception
        End Try


    End Sub
    ''' <summary>
    ''' Normalises the pipe name and starts a listener in each empty or dead slot; a call made while
    ''' another is in progress, or when all slots already have live listeners, returns without doing
    ''' anything.
    ''' </summary>
    Public Sub StartPipe(pPipeName As String)
        Try
            If m_AlreadyStartingPipe = True Then
                Exit Sub
            End If

            m_AlreadyStartingPipe = True
            ' InStr returns 0 when the prefix is absent, so "Foo" becomes "\\.\pipe\Foo" while a
            ' full pipe path is kept as given.
            If InStr(pPipeName, "\\.\pipe") = 0 Then
                pPipeName = "\\.\pipe\" & pPipeName
            End If

            m_pipeName = pPipeName

            If NumberOfThreadsListening() = listenThreads.Length Then
                m_AlreadyStartingPipe = False
                Exit Sub
            End If

            ' Cleared before any listener starts, otherwise a listener restarted after StopPipe
            ' would exit on its first connection.
            m_StopPipe = False
            Dim blnListeningStatus As Boolean = True
            For i = 0 To listenThreads.Length - 1
                blnListeningStatus = True
                If listenThreads(i) Is Nothing Then
                    blnListeningStatus = False
                Else
                    If listenThreads(i).IsAlive = False Then
                        blnListeningStatus = False
                    End If
                End If

                If blnListeningStatus = False Then
                    listenThreads(i) = New Thread(AddressOf ListenForClients)
                    listenThreads(i).IsBackground = True
                    listenThreads(i).Start()
                    m_running = True
                End If
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
        m_AlreadyStartingPipe = False
    End Sub
    ''' <summary>
    ''' Runs on its own thread for one connected client: it reads a single request (possibly in
    ''' several chunks), answers it, closes the handle and removes the client from the list.
    ''' </summary>
    Private Sub ProcessPipeMessage(clientObj As Object)
        Dim pClient As PipeClient = Nothing
        Try
            pClient = CType(clientObj, PipeClient)
            Dim pFinished As Boolean = False
            Dim pBuffer(BUFFER_SIZE - 1) As Byte
            Dim pMessageInBytes As New List(Of Byte)
            Dim pBytesRead As Integer

            Try
                ' Despite its name, pFinished being True means keep reading: it stays True only
                ' when ReadFile fails with ERROR_MORE_DATA, i.e. the message is longer than the
                ' buffer.
                pFinished = True
                Do While pFinished

                    Dim pResult As Integer = ReadFile(pClient.handle, pBuffer(0), BUFFER_SIZE, pBytesRead, 0)

                    Dim pErrorCodeStateConnection As Integer = Marshal.GetLastWin32Error()
                    If pResult <> 0 Then
                        pFinished = False
                    Else
                        If pErrorCodeStateConnection = 234 Then  '234 = ERROR_MORE_DATA
                            pFinished = True
                        Else
                            pFinished = False
                        End If
                    End If
                    ' A zero-byte read, or a single 0 byte (the end marker SendMessageBackToClient
                    ' writes after an exact multiple of 65,536 bytes), ends the request without
                    ' adding those bytes.
                    If pBytesRead = 0 Then
                        Exit Do

                    ElseIf pBytesRead = 1 AndAlso pBuffer(0) = 0 Then
                        Exit Do
                    Else
                        Dim pByteToProcessControl As Byte() = New Byte(pBytesRead - 1) {}
                        Array.Copy(pBuffer, pByteToProcessControl, pBytesRead)
                        pMessageInBytes.AddRange(pByteToProcessControl)
                        ' A short chunk ends the message; e.g. a 100,000-byte request is read as
                        ' 65,536 bytes with more data pending, then 34,464 bytes, which is below
                        ' BUFFER_SIZE and stops the loop.
                        If pBytesRead < BUFFER_SIZE Then
                            Exit Do
                        End If
                    End If

                Loop

                If pMessageInBytes.Count > 0 Then
                    ' The collected bytes are decoded as UTF-8 before parsing, and
                    ' ParsePipeCommand's result is written back on the same handle as the reply.
                    Dim pMessageFromClient As String = ParsePipeCommand(Encoding.UTF8.GetString(pMessageInBytes.ToArray()))
                    If pMessageFromClient.Length > 0 Then
                        SendMessageBackToClient(pMessageFromClient, pClient)
                    Else
                        SendMessageBackToClient("True", pClient)
                    End If
                    pMessageInBytes.Clear()
                End If

            Catch ex As Exception

            Finally
                ' Closing in Finally makes sure the handle is flushed, disconnected and closed
                ' even when parsing or replying throws.
                CloseThisHandle(pClient.handle, True, True)
            End Try
        Catch ex As Exception
            Try
                CloseThisHandle(pClient.handle, True, True)
            Catch ex1 As Exception

            End Try
        End Try
        Try
            ' Removal happens after the handle is closed, so the timer may still see this entry
            ' briefly; Remove with an entry that is already gone has no effect.
            Using pTimedLock As TimedLock = TimedLock.Lock(m_pipeClients)
                m_pipeClients.Remove(pClient)
            End Using
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Flushing first waits until the client has read what was written, and disconnecting before
    ''' closing ends the client's side; p_Handle is set to -1 only if CloseHandle succeeds, so
    ''' repeat calls become no-ops.
    ''' </summary>
    Private Sub CloseThisHandle(ByRef p_Handle As Integer, p_FlushBuffer As Boolean, p_DisconnectFromHandle As Boolean)
        If p_Handle = -1 Then
            Exit Sub
        End If

        If p_FlushBuffer Then
            FlushFileBuffers(p_Handle)
        End If

        If p_DisconnectFromHandle Then
            DisconnectNamedPipe(p_Handle)
        End If

        If CloseHandle(p_Handle) > 0 Then
            p_Handle = -1
        End If
    End Sub

    ''' <summary>
    ''' Writes the whole UTF-8 reply in one WriteFile; when the length is an exact multiple of
    ''' BUFFER_SIZE it follows up with a single 0 byte so a chunked reader knows the reply ended.
    ''' </summary>
    Private Sub SendMessageBackToClient(message As String, Client As PipeClient)

        Try
            Dim pBuf() As Byte = ASCIIEncoding.UTF8.GetBytes(message)
            Dim pNumberOfChunks As Double = pBuf.Length / BUFFER_SIZE
            Dim cbWritten As Integer = -1

            WriteFile(Client.handle, pBuf(0), pBuf.Length, cbWritten, 0)

            Dim pNumberOfChunksAsInt As Integer = 0
            ' Parsing the Double's text only succeeds for whole numbers: 65,536 bytes gives "1"
            ' and sends the marker, while 100 bytes gives a fraction that fails to parse, leaving
            ' 0 and no marker.
            Integer.TryParse(pNumberOfChunks.ToString, pNumberOfChunksAsInt)
            If pNumberOfChunksAsInt Then
                ' The pause separates the 0-byte marker from the preceding write before it is sent
                ' as its own message.
                Thread.Sleep(200)
                ReDim pBuf(0)
                pBuf(0) = &H0
                WriteFile(Client.handle, pBuf(0), pBuf.Length, cbWritten, 0)
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private m_SendMessageToServerLockObject As Object = New Object

    ''' <summary>
    ''' Sends pMessage to the named pipe on a background thread and returns its reply, or "" when
    ''' not waiting, when no reply arrives within 15 seconds, or on error.
    ''' </summary>
    Public Function SendMessageToPipeServer(ByVal pPipeName As String, ByVal pMessage As String, ByVal pWaitForResponse As Boolean) As String
        Dim pMessageReply As String = ""
        Try
            Dim pListParam As New List(Of Object)

            ' The lock is held while waiting, so waiting sends run one at a time; with
            ' pWaitForResponse False it is released as soon as the thread starts.
            Using pTimedLock As TimedLock = TimedLock.Lock(m_SendMessageToServerLockObject, 10)

                pListParam.Add(pPipeName)
                pListParam.Add(pMessage)
                pListParam.Add(pWaitForResponse)
                ' Slot 3 is the reply slot that SendMessageToPipeServerThread fills; the list is
                ' shared, so the reply is read only after a successful Join.
                pListParam.Add("")



                Dim pThread As Thread = New Thread(AddressOf SendMessageToPipeServerThread)
                pThread.Name = "SendMessageToPipeServerThread"
                pThread.IsBackground = True
                pThread.Start(pListParam)

                If pWaitForResponse Then
                    ' If the worker is still running after 15,000 ms, its reply is discarded and
                    ' "" is returned while the worker keeps going in the background.
                    If pThread.Join(15000) Then
                        pMessageReply = CStr(pListParam.Item(3))
                    End If
                End If

            End Using
        Catch ex As Exception
            LogError(ex)
        End Try
        Return pMessageReply
    End Function


    ''' <summary>
    ''' Connects as a pipe client with retries, sends the message and collects the whole reply into
    ''' slot 3 of the parameter list; an empty message only opens and closes the connection.
    ''' </summary>
    Private Sub SendMessageToPipeServerThread(ByVal pThreadObject As Object)
        Dim pPipeHandle As Integer = INVALID_HANDLE_VALUE
        Try
            Dim pListParam As List(Of Object) = CType(pThreadObject, List(Of Object))
            Dim pPipeName As String = CStr(pListParam.Item(0))
            Dim pMessage As String = CStr(pListParam.Item(1))
            Dim pWaitForResponse As Boolean = CBool(pListParam.Item(2))
            Dim pConnectionAttempts As Integer = 0
            If InStr(pPipeName, "\\.\pipe") = 0 Then
                pPipeName = "\\.\pipe\" & pPipeName
            End If
            pListParam.Item(3) = ""

            ' Retry rules: a busy pipe waits up to 500 ms per try for up to 11 tries, a missing
            ' pipe gives up after one try, and any other error retries up to 4 times 30 ms apart.
            Do
                pPipeHandle = CreateFile(pPipeName, GENERIC_READ Or GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
                If pPipeHandle = INVALID_HANDLE_VALUE Then
                    Dim pErrorOnCreate As Integer = Marshal.GetLastWin32Error()
                    If pErrorOnCreate = ERROR_PIPE_BUSY Then
                        pConnectionAttempts += 1
                        ' WaitNamedPipe returning 1 means an instance became free; after 10 busy
                        ' attempts control falls through to Exit Do with the handle still invalid.
                        If WaitNamedPipe(pPipeName, 500) = 1 Then
                            If pConnectionAttempts <= 10 Then Continue Do
                        Else
                            Thread.Sleep(500)
                            If pConnectionAttempts <= 10 Then
                                Continue Do
                            Else
                                Exit Do
                            End If
                        End If
                    ElseIf pErrorOnCreate = ERROR_FILE_NOT_FOUND Then
                        pConnectionAttempts += 1
                        Thread.Sleep(10)
                        Exit Do
                    Else
                        pConnectionAttempts += 1
                        Thread.Sleep(30)
                        If pConnectionAttempts > 3 Then
                            Exit Do
                        Else
                            Continue Do
                        End If
                    End If
                End If
                Exit Do
            Loop

            If pPipeHandle = INVALID_HANDLE_VALUE Then Exit Sub

            If pMessage.Length Then

                Dim pWriteBuffer() As Byte
                pWriteBuffer = Encoding.UTF8.GetBytes(pMessage)
                Dim pNumberOfMessageChunks As Double = pWriteBuffer.Length / BUFFER_SIZE
                Dim pPipeReadMode As Integer = PIPE_READMODE_MESSAGE
                Dim pPipeResult As Integer

                Dim pMoreData As Boolean = False
                Dim pChunkedResponse As New List(Of Byte)
                Dim pMessageBytes() As Byte = New Byte(BUFFER_SIZE - 1) {}
                Dim pBytesRead As Integer = -1

                ' The client handle is switched to message read mode before TransactNamedPipe,
                ' which needs it, so the reply arrives as one message.
                SetNamedPipeHandleState(pPipeHandle, pPipeReadMode, 0, 0)

                ' TransactNamedPipe writes the request and reads the reply in one call; a reply
                ' larger than 65,536 bytes makes it fail with ERROR_MORE_DATA (234) after filling
                ' the buffer.
                pPipeResult = TransactNamedPipe(pPipeHandle, pWriteBuffer(0), pWriteBuffer.Length, pMessageBytes(0), pMessageBytes.Length, pBytesRead, 0)

                If pPipeResult Then
                    pMoreData = False
                    Dim pByteToProcessControl As Byte() = New Byte(pBytesRead - 1) {}
                    Array.Copy(pMessageBytes, pByteToProcessControl, pBytesRead)
                    pChunkedResponse.AddRange(pByteToProcessControl)
                Else
                    Dim pLastError As Integer = Marshal.GetLastWin32Error()
                    ' The first chunk from the transaction is kept, then ReadFile is repeated
                    ' while it keeps reporting ERROR_MORE_DATA; a successful read brings the last
                    ' chunk and any other error stops the loop.
                    If pLastError = 234 Then
                        Dim pByteToProcessControl As Byte() = New Byte(pBytesRead - 1) {}

                        Array.Copy(pMessageBytes, pByteToProcessControl, pBytesRead)
                        pChunkedResponse.AddRange(pByteToProcessControl)
                        Do
                            pPipeResult = ReadFile(pPipeHandle, pMessageBytes(0), pMessageBytes.Length, pBytesRead, 0)
                            If pPipeResult Then
                                pMoreData = False
                                ReDim pByteToProcessControl(pBytesRead - 1)
                                Array.Copy(pMessageBytes, pByteToProcessControl, pBytesRead)
                                pChunkedResponse.AddRange(pByteToProcessControl)
                            Else
                                pLastError = Marshal.GetLastWin32Error()
                                If pLastError = 234 Then
                                    pMoreData = True
                                    ReDim pByteToProcessControl(pBytesRead - 1)
                                    Array.Copy(pMessageBytes, pByteToProcessControl, pBytesRead)
                                    pChunkedResponse.AddRange(pByteToProcessControl)
                                Else
                                    pMoreData = False
                                End If
                            End If

                        Loop While pMoreData
                    End If
                End If


                ' The chunks are decoded as UTF-8 only when something was read, so a failed
                ' transaction leaves the "" set earlier in slot 3.
                If pChunkedResponse.Count > 0 Then
                    pListParam.Item(3) = Encoding.UTF8.GetString(pChunkedResponse.ToArray)
                End If
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
        Try
            ' Runs on every path, including when the connection failed and the handle is still -1.
            CloseHandle(pPipeHandle)
            pPipeHandle = INVALID_HANDLE_VALUE
        Catch ex As Exception
        End Try

    End Sub
End Class
