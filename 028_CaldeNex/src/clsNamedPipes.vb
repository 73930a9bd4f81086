Option Strict On
Option Explicit On

Imports System.Threading
Imports TaltetraCommon
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices

Public Class clsNamedPipes

#Region "Constants"
    'Security Descriptor
    Private Const SECURITY_DESCRIPTOR_REVISION As Integer = (1)
    Private Const SECURITY_DESCRIPTOR_MIN_LENGTH As Integer = (20)

    Private Const GPTR As Long = &H40 'Fixed or zero-initialized memory
    'Create Named Pipes
    Private Const PIPE_ACCESS_DUPLEX As Short = &H3S
    Private Const PIPE_READMODE_MESSAGE As Short = &H2S
    Private Const PIPE_TYPE_MESSAGE As Short = &H4S
    Private Const PIPE_WAIT As Short = &H0S
    Private Const FILE_FLAG_WRITE_THROUGH As Integer = &H80000000
    Private Const PIPE_REJECT_REMOTE_CLIENTS As Integer = &H8
    'Pipe Security and Access Rights
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const OPEN_EXISTING As Integer = 3
    Private Const FILE_SHARE_READ As Integer = 1
    Private Const FILE_SHARE_WRITE As Integer = 2
    Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80

    Private Const FILE_FLAG_NO_BUFFERING As Integer = &H20000000
    Private Const INVALID_HANDLE_VALUE As Integer = -1

    Private Const ERROR_PIPE_BUSY As Integer = 231
    Private Const ERROR_PIPE_CONNECTED As Integer = 535

    Private Const ERROR_FILE_NOT_FOUND As Integer = 2

    Public Const BUFFER_SIZE As Integer = 65536

#End Region

#Region "Structs"
    ''' <summary>
    ''' The layout must match the Win32 SECURITY_ATTRIBUTES. nLength is set with Marshal.SizeOf
    ''' before use.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SECURITY_ATTRIBUTES
        Public nLength As Integer
        Public lpSecurityDescriptor As IntPtr
        Public bInheritHandle As Integer
    End Structure
#End Region

#Region "Classes"
    ''' <summary>
    ''' A handle of -1 means no open handle. connectionTime is taken from SystemUpTime when the
    ''' object is created.
    ''' </summary>
    Public Class PipeClient
        Public sessionID As Integer = -1
        Public handle As Integer = -1
        Public connectionTime As ULong = SystemUpTime()
        Public ReadThread As Thread = Nothing

        Public Sub New()

        End Sub

    End Class
#End Region


#Region "API Declares"

    ' Required For Pipe Security Descriptor
    Private Declare Auto Function ConvertStringSecurityDescriptorToSecurityDescriptor Lib "ADVAPI32.dll" (ByVal StringSecurityDescriptor As String, ByVal StringSDRevision As Integer, ByRef SecurityDescriptor As IntPtr, ByRef SecurityDescriptorSize As Integer) As Integer

    Private Declare Function InitializeSecurityDescriptor Lib "advapi32.dll" (ByVal pSecurityDescriptor As Integer, ByVal dwRevision As Integer) As Integer
    Private Declare Function SetSecurityDescriptorDacl Lib "advapi32.dll" (ByVal pSecurityDescriptor As Integer, ByVal bDaclPresent As Boolean, ByVal pDacl As Integer, ByVal bDaclDefaulted As Boolean) As Integer
    Private Declare Function GlobalAlloc Lib "kernel32" (ByVal wFlags As Integer, ByVal dwBytes As Integer) As Integer
    Private Declare Function GlobalFree Lib "kernel32" (ByVal hMem As Integer) As Integer
    '
    'Create a Named Pipe
    Private Declare Function CreateNamedPipe Lib "kernel32" Alias "CreateNamedPipeA" (
        ByVal lpName As String,
        ByVal dwOpenMode As Integer,
        ByVal dwPipeMode As Integer,
        ByVal nMaxInstances As Integer,
        ByVal nOutBufferSize As Integer,
        ByVal nInBufferSize As Integer,
        ByVal nDefaultTimeOut As Integer,
        ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES) As Integer

    'Wait For Client
    Private Declare Function ConnectNamedPipe Lib "kernel32" (
        ByVal hNamedPipe As Integer,
        ByVal lpOverlapped As Integer) As Integer

    'Close the Pipe
    Private Declare Function CloseHandle Lib "kernel32" (
        ByVal hObject As Integer) As Integer

    'Write To Pipe
    Private Declare Function WriteFile Lib "kernel32" (
        ByVal hFile As Integer,
        ByRef lpBuffer As Byte,
        ByVal nNumberOfBytesToWrite As Integer,
        ByRef lpNumberOfBytesWritten As Integer,
        ByVal lpOverlapped As Integer) As Integer

    'Read From Pipe
    Private Declare Function ReadFile Lib "kernel32" (
        ByVal hFile As Integer,
        ByRef lpBuffer As Byte,
        ByVal nNumberOfBytesToRead As Integer,
        ByRef lpNumberOfBytesRead As Integer,
        ByVal lpOverlapped As Integer) As Integer

    'Flush the File Buffer
    Private Declare Function FlushFileBuffers Lib "kernel32" (
        ByVal hFile As Integer) As Integer

    'Disconnect From Pipe
    Private Declare Function DisconnectNamedPipe Lib "kernel32" (
        ByVal hNamedPipe As Integer) As Integer

    Private Declare Function CallNamedPipe Lib "kernel32" Alias "CallNamedPipeA" (
        ByVal lpNamedPipeName As String,
        ByRef lpInBuffer As Byte,
        ByVal nInBufferSize As Integer,
        ByRef lpOutBuffer As Byte,
        ByVal nOutBufferSize As Integer,
        ByRef lpBytesRead As Integer,
        ByVal nTimeOut As Integer) As Integer

    Private Declare Function TransactNamedPipe Lib "kernel32" (
        ByVal hFile As Integer,
        ByRef lpInBuffer As Byte,
        ByVal nInBufferSize As Integer,
        ByRef lpOutBuffer As Byte,
        ByVal nOutBufferSize As Integer,
        ByRef lpBytesRead As Integer,
        ByVal lpOverlapped As Integer) As Integer

    Private Declare Function SetNamedPipeHandleState Lib "kernel32" (
        ByVal lpNamedPipeName As Integer,
        ByRef lpMode As Integer,
        ByVal lpMaxCollectionCount As Integer,
        ByVal lpCollectDataTimeout As Integer) As Integer

    Private Declare Function WaitNamedPipe Lib "kernel32.dll" Alias "WaitNamedPipeA" (
        ByVal lpNamedPipeName As String,
        ByVal nTimeOut As Integer) As Integer

    'Open an Existing Pipe
    Private Declare Auto Function CreateFile Lib "kernel32.dll" Alias "CreateFile" (
        ByVal lpFileName As String,
        ByVal dwDesiredAccess As Integer,
        ByVal dwShareMode As Integer,
        ByVal lpSecurityAttributes As IntPtr,
        ByVal dwCreationDisposition As Integer,
        ByVal dwFlagsAndAttributes As Integer,
        ByVal hTemplateFile As IntPtr) As Integer

#End Region

#Region "Windows Service"
    Private Function ParsePipeCommand(pPipeData As String) As String
        Return "True"
    End Function

#End Region

#Region "Events"

    Public Delegate Sub ErrorOccuredHandler(strException As String)

    Public Delegate Sub PipeStoppedListeningHandler(bPipeStoppedByApplicationExit As Boolean)

    Public Event ErrorOccured As ErrorOccuredHandler

    Public Event PipeStoppedListening As PipeStoppedListeningHandler

    Private m_WindowsVersion As Integer = Environment.OSVersion.Version.Major

    Private m_pipeName As String
    Private listenThreads() As Thread
    Private m_running As Boolean
    Private m_pipeClients As List(Of PipeClient)
    Private m_StopPipe As Boolean = False
    Private WithEvents m_TmrCheckIfClientStreamIsStuck As System.Timers.Timer
    Private m_ParsePipeLockObject As New Object
    Private m_PipeInstancesToCreate As Integer = 0
    Private m_AlreadyStartingPipe As Boolean = False
    Private m_SendMessageToServerLockObject As New Object
#End Region
    ''' <summary>
    ''' The 5000 ms timer is created stopped. ListenForClients starts it when a client is accepted.
    ''' </summary>
    Public Sub New(ByRef pRefTaltetraServerObject As Object, pPipeInstancesToCreate As Integer)
        'constructor
        m_PipeInstancesToCreate = pPipeInstancesToCreate
        ' ReDim takes the upper bound, so one is subtracted: 4 requested instances give
        ' listenThreads(3), four slots. Zero stays zero and still gives one slot. A count of -1
        ' gives an empty array, and StartPipe then starts no listener.
        If pPipeInstancesToCreate > 0 Then
            m_PipeInstancesToCreate -= 1
        End If

        ' create array of threads for x amount of simultaneous connections
        ReDim listenThreads(m_PipeInstancesToCreate)
        m_pipeClients = New List(Of PipeClient)

        'Check if CLient is Still Connected Timer
        m_TmrCheckIfClientStreamIsStuck = New System.Timers.Timer(5000)

    End Sub

    Private Sub ListenForClients()

        'Temp Client Handle
        Dim hPipe As Integer = -1

        Dim SECURITY_DESCRIPTOR_REVISION As Integer = 1
        Dim intSecurityDescriptorBufferSize As Integer = 256

        ' SY gets FA and BA gets the access mask 0x12019f. No other account has an entry.
        Dim strPipeSDDL As String = "D:PAI(A;;FA;;;SY)(A;;0x12019f;;;BA)"
        'D: Dacl – Only Dacl should be set for named pipes otherwise access will be denied
        'P: Protected – Prevent ACEs inheritence from parent object(s)
        'AI: Auto Inherited – Is auto-inherit to children enabled

        'Create Pipe
        Dim secA As SECURITY_ATTRIBUTES
        Dim pSecurityDescriptor As IntPtr = IntPtr.Zero
        secA = New SECURITY_ATTRIBUTES

        'Create the Security Descriptor.
        Dim intSDRevision As Integer = 1
        Dim intSecurityDescriptorSize As Integer = 0
        Dim sdRet As Integer = ConvertStringSecurityDescriptorToSecurityDescriptor(strPipeSDDL, intSDRevision, pSecurityDescriptor, intSecurityDescriptorSize)

        'Check whether Conversion was Successful.
        If sdRet <> 1 Then
            pSecurityDescriptor = Marshal.AllocHGlobal(intSecurityDescriptorBufferSize)

            'Initialize the new security descriptor.
            Dim initializeOk As Integer = InitializeSecurityDescriptor(CInt(pSecurityDescriptor), SECURITY_DESCRIPTOR_REVISION)
            If initializeOk <> 0 Then

                Dim setAclOk As Integer = SetSecurityDescriptorDacl(CInt(pSecurityDescriptor), True, 0, False)
            End If
        End If

        'Configure the Security Attributes.
        secA.nLength = Marshal.SizeOf(secA)
        secA.bInheritHandle = 0
        secA.lpSecurityDescriptor = pSecurityDescriptor

        Try
            'Open a Named Pipe. This will be used to Communicate 
            'between the Client and Server Applications.
            Dim lngOpenMode As Integer = PIPE_ACCESS_DUPLEX _
                Or FILE_FLAG_WRITE_THROUGH
            Dim lngPipeMode As Integer = PIPE_TYPE_MESSAGE _
                Or PIPE_READMODE_MESSAGE _
                Or PIPE_REJECT_REMOTE_CLIENTS _
                Or PIPE_WAIT
            While True
                ' 255 is the Win32 value for unlimited instances, so every listener can keep
                ' creating instances of the same name. Each connected instance is handed to a read
                ' thread and a fresh one is created on the next pass. 500 is the default wait in
                ' milliseconds for clients calling WaitNamedPipe with the default timeout.
                hPipe = CreateNamedPipe(m_pipeName, lngOpenMode, lngPipeMode, 255, BUFFER_SIZE, BUFFER_SIZE, 500, secA)

                'If the Pipe could not be Created, a Value of -1 is Returned.
                If hPipe = -1 Then
                    ' A failed CreateNamedPipe ends this listener. Only StartPipe starts a
                    ' replacement.
                    Exit While
                End If

                'Wait for A Client to Connect. PIPE_WAIT in Lpmode 
                'comes into play here. The Loop Will Wait here until a Client Connects.
                Dim retvaltemp As Integer = ConnectNamedPipe(hPipe, 0)

                ' Read straight after the call, before another P/Invoke can overwrite it. Declare
                ' statements record the last Win32 error.
                Dim lastError As Integer = Marshal.GetLastWin32Error()
                ' 0 means the connect failed, if we got the last error and it is already connected the Pipe is ok
                Dim clientConnected As Boolean = False

                If retvaltemp = 0 Then
                    ' ERROR_PIPE_CONNECTED means the client opened the pipe between
                    ' CreateNamedPipe and ConnectNamedPipe. ConnectNamedPipe returns zero in that
                    ' case, yet the connection is usable.
                    If lastError = ERROR_PIPE_CONNECTED Then
                        clientConnected = True
                    Else
                        clientConnected = False
                    End If
                Else
                    clientConnected = True
                End If

                ' if the client did not connect close the handle and exit
                If Not clientConnected Then
                    CloseHandle(hPipe)
                    hPipe = -1
                    Exit While
                End If

                ' StopPipe wakes each blocked ConnectNamedPipe by connecting to it as a client.
                ' With the flag already set, that connection is closed here and the listener ends
                ' instead of serving it.
                If m_StopPipe Then
                    CloseHandle(hPipe)
                    hPipe = -1
                    Exit While
                End If

                ' Only a result of 0 lets the client through. Any other value hangs up before a
                ' read thread starts.
                Dim lngPeerResult As Long = clsVerifyPeer.VerifyNamedPipePeer(hPipe)

                'Make Sure We Have Correct Client. Continue Only If the peer is safe.
                If lngPeerResult = 0 Then
                    ' if the connection is from a safe local account, process the connected client request
                    'get ref to clientStream and add to list of active clients
                    Using modTimeLock.TimedLock.Lock(m_pipeClients)
                        ' The thread starts before the Add below, but its final Remove goes
                        ' through a TimedLock on m_pipeClients, the same object this block holds.
                        Dim pipeClient As New PipeClient With {
                            .handle = hPipe
                            }

                        pipeClient.ReadThread = New Thread(AddressOf Me.ProcessPipeMessage)
                        pipeClient.ReadThread.IsBackground = True
                        pipeClient.ReadThread.Start(pipeClient)

                        'Start check if Client is Still Connected Timer 
                        m_TmrCheckIfClientStreamIsStuck.Start()

                        m_pipeClients.Add(pipeClient)
                    End Using
                Else
                    ' the connection is not from a safe local account, hang up on it
                    CloseHandle(hPipe)
                    hPipe = -1
                    clientConnected = False
                End If

            End While

        Catch ex As Exception
            LogError(ex)
        End Try

        Try
            If pSecurityDescriptor <> IntPtr.Zero Then
                Marshal.FreeHGlobal(pSecurityDescriptor)
                pSecurityDescriptor = IntPtr.Zero
            End If
        Catch ex As Exception
            LogError(ex)
        End Try

        Try
            ' True only when StopPipe ended the listener. False reports that CreateNamedPipe or
            ' ConnectNamedPipe failed or an exception occurred.
            RaiseEvent PipeStoppedListening(m_StopPipe)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub m_TmrCheckIfClientStreamIsStuck_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles m_TmrCheckIfClientStreamIsStuck.Elapsed
        'Check if Client is Still connected
        Try
            Dim lngSystemTicks As ULong = SystemUpTime()
            Using modTimeLock.TimedLock.Lock(m_pipeClients)
                If m_pipeClients.Count = 0 Then
                    'Nothing to do. no sense in checking client if there aren't any
                    m_TmrCheckIfClientStreamIsStuck.Stop()
                    Exit Sub
                End If

                'Check if there are Clients
                For i As Integer = (m_pipeClients.Count - 1) To 0 Step -1
                    If m_pipeClients(i) Is Nothing Then
                        m_pipeClients.RemoveAt(i)
                    Else
                        'A connection time ahead of the current tick is brought back to it
                        If m_pipeClients(i).connectionTime > lngSystemTicks Then
                            m_pipeClients(i).connectionTime = lngSystemTicks
                        End If

                        'Check if Difference is greater than 15 and the Read Thread is dead
                        If (lngSystemTicks - m_pipeClients(i).connectionTime > 15) _
                                AndAlso (Not m_pipeClients(i).ReadThread.IsAlive) Then

                            Try
                                'Found a dead connection 
                                m_pipeClients.RemoveAt(i)
                            Catch ex As Exception

                            End Try


                        End If
                    End If
                Next
            End Using

        Catch ex As Exception

        End Try


    End Sub

    Public ReadOnly Property PipeThreadAlive() As Boolean
        Get
            'Check how many Threads are Live and Waiting
            If NumberOfThreadsListening() > 0 Then
                Return True
            End If

            Return False
        End Get
    End Property

    Private Function NumberOfThreadsListening() As Integer
        Dim intThreadCounter As Integer = 0
        For i As Integer = 0 To listenThreads.Length - 1
            If listenThreads(i) IsNot Nothing Then
                If listenThreads(i).IsAlive Then
                    intThreadCounter = intThreadCounter + 1
                End If
            End If
        Next
        Return intThreadCounter
    End Function

    Public ReadOnly Property PipeThreadActive() As String
        Get
            If NumberOfThreadsListening() > 0 Then
                Return "Active: True"
            End If

            Return "Active: False"
        End Get
    End Property

    Public ReadOnly Property Running As Boolean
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

    Public Sub StopPipe()

        If m_running Then

            ' terminate the very last thread by robing a client of a handle
            ' the client will throw a read exception, then the listen thread will finally exit

            Dim i As Integer = 0
            ' Set before the wake-up connections below, or a listener would treat them as real
            ' clients and wait again.
            m_StopPipe = True
            Try
                While NumberOfThreadsListening() <> 0
                    'Client model
                    SendMessageToPipeServer(m_pipeName, "", False)
                    Thread.Sleep(10)
                    i += 1
                    If i > 100 Then
                        Exit While
                    End If
                End While
            Catch ex As Exception

            End Try


            Try
                For Each pClient As PipeClient In m_pipeClients.ToArray()
                    Try
                        'Forced closing
                        CloseThisHandle(pClient.handle, True, True)
                        Thread.Sleep(50)
                        If pClient.ReadThread IsNot Nothing Then
                            If pClient.ReadThread.IsAlive = True Then
                                pClient.ReadThread.Abort()
                            End If
                        End If
                    Catch
                    End Try

                Next
                m_running = False

            Catch ex As Exception

            End Try



        End If

    End Sub

    Public Sub StartPipe(pPipeName As String)
        Try
            ' Blocks a second start while one is in progress. The flag is cleared on every exit
            ' path, including after an exception.
            If m_AlreadyStartingPipe Then
                Exit Sub
            End If
            m_AlreadyStartingPipe = True

            'Check that running one pipe. 
            If InStr(pPipeName, "\\.\pipe") = 0 Then
                ' InStr matches anywhere, so a full name such as \\.\pipe\x is kept as is and a
                ' bare name gets the prefix.
                pPipeName = "\\.\pipe\" & pPipeName
            End If


            m_pipeName = pPipeName

            ' When all slots are alive the pipe is already served. Otherwise only empty or dead
            ' slots are refilled, so calling StartPipe again restarts listeners that ended.
            If NumberOfThreadsListening() = listenThreads.Length Then
                'Already Running 
                m_AlreadyStartingPipe = False
                Exit Sub
            End If

            'Start
            m_StopPipe = False

            Dim bFlag As Boolean = True

            For i As Integer = 0 To listenThreads.Length - 1
                bFlag = True
                If listenThreads(i) Is Nothing Then
                    bFlag = False
                ElseIf Not listenThreads(i).IsAlive Then
                    bFlag = False
                End If
                If bFlag = False Then

                    listenThreads(i) = New Thread(AddressOf Me.ListenForClients)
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
    ''' Handles exactly one request per connection: read the whole message, answer it, then close
    ''' the handle and drop the client from the list.
    ''' </summary>
    Private Sub ProcessPipeMessage(clientObj As Object)
        Dim handler As PipeClient = Nothing
        Try

            handler = CType(clientObj, PipeClient)

            Dim blnMoreToRead As Boolean = False

            ' One buffer per connection, the same size as the pipe's in and out buffers.
            Dim data() As Byte = New Byte(BUFFER_SIZE - 1) {}

            Dim lngBytesRead As Integer
            Dim lngRetval As Integer
            Dim strResponse As String
            Dim lstComplete As New List(Of Byte)

            Try


                blnMoreToRead = True
                Do While blnMoreToRead
                    lngRetval = ReadFile(handler.handle, data(0), BUFFER_SIZE, lngBytesRead, 0)
                    Dim l_lastError As Integer = Marshal.GetLastWin32Error()
                    If lngRetval <> 0 Then
                        blnMoreToRead = False
                    Else
                        If Marshal.GetLastWin32Error() = 234 Then 'ERROR_MORE_DATA
                            blnMoreToRead = True
                        Else
                            blnMoreToRead = False
                        End If
                    End If

                    'Join Byte Array Chunks Together to Form a Complete Byte Array
                    'Doing ths until the 0 byte is encountered
                    If lngBytesRead = 0 Then Exit Do
                    ' A lone zero byte is the end marker that SendMessageBackToClient writes after
                    ' a reply that exactly fills whole buffers. It ends the read without being
                    ' added to the message.
                    If lngBytesRead = 1 Then
                        If data(0) = 0 Then Exit Do
                    End If

                    ' Only the bytes from this read are copied, since data still holds older bytes
                    ' past lngBytesRead.
                    Dim bytesOnly((lngBytesRead - 1)) As Byte
                    Array.Copy(data, bytesOnly, lngBytesRead)
                    lstComplete.AddRange(bytesOnly)

                    ' A short read ends the message. Otherwise the loop repeats only while
                    ' ReadFile reported ERROR_MORE_DATA (234), which means the message is longer
                    ' than the buffer.
                    If lngBytesRead < BUFFER_SIZE Then Exit Do
                Loop

                'Something Found. String Can Not be Null.
                If lstComplete.Count > 0 Then

                    'Parse the Complete message into A String

                    'HERE WE PARSE THE COMPLETE MESSAGE COMMING THROUGH THE WINDOWS PIPE
                    strResponse = ParsePipeCommand(Encoding.UTF8.GetString(lstComplete.ToArray))
                    'HERE WE PARSE THE COMPLETE MESSAGE COMMING THROUGH THE WINDOWS PIPE

                    'Send Results back to the Client.
                    If strResponse.Length > 0 Then
                        ' An empty parse result is still answered with "True", so a parsed message
                        ' always gets a nonempty reply.
                        SendMessageBackToClient(strResponse, handler)
                    Else
                        SendMessageBackToClient("True", handler)
                    End If
                    'Clear List
                    lstComplete.Clear()
                End If

            Catch ex As Exception
            Finally
                'Close the Handle to the Pipe.
                CloseThisHandle(handler.handle, True, True)
            End Try

        Catch ex As Exception
            Try
                CloseThisHandle(handler.handle, True, True)
            Catch exx As Exception

            End Try

        End Try


        Try
            Using modTimeLock.TimedLock.Lock(m_pipeClients)
                m_pipeClients.Remove(handler)
            End Using
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' FlushFileBuffers waits for the client to read what was written before DisconnectNamedPipe
    ''' discards unread data. The handle becomes INVALID_HANDLE_VALUE only when CloseHandle
    ''' succeeds, so a second call on the same variable does nothing.
    ''' </summary>
    Private Sub CloseThisHandle(ByRef p_Handle As Integer, ByVal p_FlushBuffer As Boolean, ByVal p_DisconnectFromHandle As Boolean)
        'See If We Have a Handle to the Pipe. 
        If p_Handle <> INVALID_HANDLE_VALUE Then

            'Flush File Buffers and Data in the Buffer is Written to the Pipe.
            If p_FlushBuffer Then FlushFileBuffers(p_Handle)

            'Disconnect the Pipe From the Handle
            If p_DisconnectFromHandle Then DisconnectNamedPipe(p_Handle)

            'Close the Handle to the Pipe.
            If CloseHandle(p_Handle) > 0 Then

                'In Case this is Called Again
                p_Handle = INVALID_HANDLE_VALUE

            End If

        End If
    End Sub

    Private Sub SendMessageBackToClient(message As String, Client As PipeClient)

        Try
            'Convert the Message to a Byte Array.
            Dim data() As Byte = Encoding.UTF8.GetBytes(message)
            Dim lngBytesWritten As Integer = -1

            'Split up the Commands into Chucks
            Dim Telegram As Double = data.Length / BUFFER_SIZE

            'Write to the Pipe.
            WriteFile(Client.handle, data(0), data.Length, lngBytesWritten, 0)
            Dim intTelegram As Integer = 0
            ' The trailing zero byte goes out only when the byte count is an exact nonzero
            ' multiple of BUFFER_SIZE. 65536 bytes gives "1" and 131072 gives "2", but 70000 gives
            ' "1.068..." which does not parse, so intTelegram stays 0. Replies shorter than the
            ' buffer never get the marker.
            Integer.TryParse(Telegram.ToString(), intTelegram)
            If intTelegram <> 0 Then
                Thread.Sleep(200)
                ReDim data(0)
                data(0) = 0
                WriteFile(Client.handle, data(0), data.Length, lngBytesWritten, 0)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try



    End Sub

#Region "Client Pipe"
    ''' <summary>
    ''' Runs the exchange on a worker thread and waits at most 15000 ms. The reply comes back
    ''' through the parameter list handed to that call's worker, and the lock on
    ''' m_SendMessageToServerLockObject serializes callers. Without pWaitForResponse, or on
    ''' timeout, the result is "".
    ''' </summary>
    Public Function SendMessageToPipeServer(pPipeName As String, pMessage As String, pWaitForResponse As Boolean) As String
        Dim strRetVal As String = ""
        Try
            Dim Params As New List(Of Object)
            Using modTimeLock.TimedLock.Lock(m_SendMessageToServerLockObject, 10)
                Params.Add(pPipeName)
                Params.Add(pMessage)
                Params.Add(pWaitForResponse)
                Params.Add("")
                Dim _thread As New Thread(AddressOf SendMessageToPipeServerThread) With {
                    .Name = "SendMessageToPipeServerThread",
                    .IsBackground = True
                }
                _thread.Start(Params)

                If pWaitForResponse AndAlso _thread.Join(15000) Then
                    strRetVal = CStr(Params(3))
                End If
            End Using

        Catch ex As Exception
            LogError(ex)
        End Try
        Return strRetVal
    End Function

    Private Sub SendMessageToPipeServerThread(pThreadObject As Object)
        Dim hPipe As Integer = INVALID_HANDLE_VALUE

        Try
            Dim Params As List(Of Object) = CType(pThreadObject, List(Of Object))
            Dim pPipeName As String = CStr(Params(0))
            Dim pMessage As String = CStr(Params(1))
            Dim pWaitForResponse As Boolean = CBool(Params(2))

            Dim lngRetval As Integer

            Dim lngRetries As Integer = 0

            If InStr(pPipeName, "\\.\pipe") = 0 Then
                pPipeName = "\\.\pipe\" & pPipeName
            End If

            ' Cleared first so a failed connection or an empty reply returns "" rather than an
            ' earlier reply.
            Params(3) = ""

            'Open a Pipe Handle.We need a handle before we send a command.
            Do
                ' Share mode 3 is FILE_SHARE_READ Or FILE_SHARE_WRITE.
                hPipe = CreateFile(pPipeName, GENERIC_READ Or GENERIC_WRITE, 3, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
                'If the Pipe is Busy by another Instance, wait for it to exit and another instance starts.
                If hPipe = -1 Then

                    lngRetval = Marshal.GetLastWin32Error
                    ' A busy server is waited on for up to 500 ms per try, and the loop gives up
                    ' after more than 10 busy tries. ERROR_FILE_NOT_FOUND means no server
                    ' instance exists, so it stops after one short pause. Other errors get up to
                    ' four attempts 30 ms apart.
                    If lngRetval = ERROR_PIPE_BUSY Then
                        lngRetries = lngRetries + 1
                        If WaitNamedPipe(pPipeName, 500) <> 1 Then
                            Thread.Sleep(500)
                        End If
                        If lngRetries > 10 Then
                            Exit Do
                        End If

                    ElseIf lngRetval = ERROR_FILE_NOT_FOUND Then
                        'Pacing is required or some commands will not be sent correctly
                        lngRetries = lngRetries + 1
                        Thread.Sleep(10)
                        Exit Do
                    Else
                        'Try Again. after a pace.
                        lngRetries = lngRetries + 1
                        Thread.Sleep(30)
                        If lngRetries > 3 Then
                            Exit Do
                        End If
                    End If


                    'Else, pipehandle was successfully created so exit loop.
                Else
                    Exit Do
                End If
            Loop

            'Make sure that we have a proper Pipe Handle.
            If hPipe = -1 Then
                Exit Sub
            End If

            ' An empty message sends nothing. Opening and closing the handle is all StopPipe
            ' needs.
            If pMessage.Length > 0 Then
                'Convert the Message to a Byte Array.
                Dim data() As Byte
                data = Encoding.UTF8.GetBytes(pMessage)

                'Split up the Commands into Chunks
                Dim Telegram As Double = data.Length / BUFFER_SIZE

                'Now, write command to the Pipe.This will activate the ReadFile 
                'in the Service program.

                Dim lngMode As Integer = PIPE_READMODE_MESSAGE

                Dim blnMoreToRead As Boolean = False

                Dim lngBytesRead As Integer

                Dim pReadBuffer(BUFFER_SIZE - 1) As Byte
                Dim bytesOnly() As Byte
                Dim lstComplete As New List(Of Byte)

                'Parse message
                'read back the response to our message 
                lngBytesRead = -1

                ' TransactNamedPipe needs the client handle in message-read mode, and CreateFile
                ' opens it in byte-read mode.
                SetNamedPipeHandleState(hPipe, lngMode, 0, 0)

                'Send the Command to the Named Pipe Server will respond to it

                If TransactNamedPipe(hPipe, data(0), data.Length, pReadBuffer(0), pReadBuffer.Length, lngBytesRead, 0) <> 0 Then

                    'Response read successfully 

                    blnMoreToRead = False

                    'Join Byte Array Chunks Together to Form a Complete Byte Array
                    bytesOnly = New Byte(lngBytesRead - 1) {}
                    Array.Copy(pReadBuffer, bytesOnly, lngBytesRead)
                    lstComplete.AddRange(bytesOnly)

                ElseIf Marshal.GetLastWin32Error() = 234 Then 'ERROR_MORE_DATA
                    'Join Byte Array Chunks Together to Form a Complete Byte Array
                    bytesOnly = New Byte(lngBytesRead - 1) {}
                    Array.Copy(pReadBuffer, bytesOnly, lngBytesRead)
                    lstComplete.AddRange(bytesOnly)

                    '
                    'This is to read the whole Message when it falls BUFFER_SIZE character amounts

                    Do
                        ' ERROR_MORE_DATA from the transaction means the reply is longer than
                        ' pReadBuffer. The rest comes through ReadFile until a read succeeds or
                        ' fails with another error.
                        lngRetval = ReadFile(hPipe, pReadBuffer(0), pReadBuffer.Length, lngBytesRead, 0)

                        If lngRetval <> 0 Then
                            blnMoreToRead = False

                            'No Error, finished reading Buffer
                            bytesOnly = New Byte(lngBytesRead - 1) {}
                            Array.Copy(pReadBuffer, bytesOnly, lngBytesRead)
                            lstComplete.AddRange(bytesOnly)
                        Else
                            If Marshal.GetLastWin32Error() = 234 Then 'ERROR_MORE_DATA
                                'Full Buffer filled with data
                                blnMoreToRead = True
                                bytesOnly = New Byte(lngBytesRead - 1) {}
                                Array.Copy(pReadBuffer, bytesOnly, lngBytesRead)
                                lstComplete.AddRange(bytesOnly)
                            Else
                                blnMoreToRead = False
                            End If
                        End If
                    Loop While blnMoreToRead

                End If

                'See if we found the response
                If lstComplete.Count > 0 Then
                    Params(3) = Encoding.UTF8.GetString(lstComplete.ToArray)
                End If

            End If
        Catch ex As Exception
            LogError(ex)
        End Try
        ' close the pipe handle
        Try
            CloseHandle(hPipe)
            hPipe = -1
        Catch ex As Exception

        End Try

    End Sub

#End Region

End Class
