Imports System.Runtime.InteropServices
Imports System.Threading
Imports TaltetraCommon.modTimeLock

Public Class clsNamedPipes

    'PRIVATE

    Private Const PIPE_READMODE_MESSAGE As Short = 2
    'used in CreateFile function call
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const OPEN_EXISTING As Integer = &H3
    Private Const FILE_SHARE_READ As Integer = &H1
    Private Const FILE_SHARE_WRITE As Integer = &H2
    'used to detect whether call to CreateFile failed
    Private Const INVALID_HANDLE_VALUE As Integer = -1
    'used to detect if error is because pipe is busy - not client that system can do this directly
    Private Const ERROR_PIPE_BUSY As Integer = 231
    Private Const ERROR_FILE_NOT_FOUND As Integer = 2

    Private m_WindowsVersion As Integer = System.Environment.OSVersion.Version.Major


    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    ''' <summary>
    ''' Buffers pass ByRef as their first element, so the native call gets the array's start address
    ''' and the size argument must not exceed the array length.
    ''' </summary>
    Private Declare Function ReadFile Lib "kernel32" (ByVal hFile As Integer, ByRef lpBuffer As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer
    Private Declare Function TransactNamedPipe Lib "kernel32" (ByVal hFile As Integer, ByRef lpInBuffer As Byte, ByVal nInBufferSize As Integer, ByRef lpOutBuffer As Byte, ByVal nOutBufferSize As Integer, ByRef lpBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer
    Private Declare Function SetNamedPipeHandleState Lib "kernel32" (ByVal lpNamedPipeName As Integer, ByRef lpMode As Integer, ByVal lpMaxCollectionCount As Integer, ByVal lpCollectDataTimeout As Integer) As Integer

    'below added for Taltetra Server pipe.
    Private Declare Function WaitNamedPipe Lib "kernel32.dll" Alias "WaitNamedPipeA" _
     (ByVal lpNamedPipeName As String, ByVal nTimeOut As Integer) As Integer
    Private Declare Auto Function CreateFile Lib "kernel32.dll" _
      (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, _
      ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, _
      ByVal dwCreationDisposition As Integer, _
      ByVal dwFlagsAndAttributes As Integer, _
      ByVal hTemplateFile As IntPtr) As Integer

    Private m_SendMessageToServerLockObject As Object = New Object()


    Public Class PipeClient

        Public sessionID As Integer
        Public handle As Integer
        Public connectionTime As ULong
        Public ReadThread As Thread

        Public Sub New()
            sessionID = -1
            handle = INVALID_HANDLE_VALUE
            connectionTime = SystemUpTime()
            ReadThread = Nothing

        End Sub
    End Class


    Public Delegate Sub ErrorOccuredHandler(ByVal strException As String)
    Public Delegate Sub PipeStoppedListeningHandler(ByVal bPipeStoppedByApplicationExit As Boolean)

    Public Event ErrorOccured As ErrorOccuredHandler
    Public Event PipeStoppedListening As PipeStoppedListeningHandler
    Public Const BUFFER_SIZE As Integer = 65536

    'setting up this constructor just so will not be possible to create a client without first 
    'providing a reference to the parent class (TaltetraClientNPC)
    Public Sub New(ByRef pRefTaltetraServerObject As Object, pPipeInstancesToCreate As Integer)

    End Sub


    ''' <summary>
    ''' Errors are only reported through ErrorOccured; an exception from a handler is swallowed so
    ''' reporting cannot fail the caller.
    ''' </summary>
    Private Sub LogError(ByVal pException As Exception)

        Try

            RaiseEvent ErrorOccured(pException.ToString)

        Catch ex As Exception
            'should not throw error on error as erroring on throw of error will throw error again

        End Try

    End Sub


    ''' <summary>
    ''' Returns the server's reply, or "" when no reply is awaited, the worker does not finish
    ''' within 15 seconds, the lock or thread start fails, or the server sends nothing.
    ''' </summary>
    Public Function SendMessageToPipeServer(pPipeName As String, pMessage As String, pWaitForResponse As Boolean) As String

        SendMessageToPipeServer = ""

        Try

            ' The worker reads these by index 0, 1, 2 and 3, so the order of the Add calls must
            ' match.
            Dim threadParams = New List(Of Object)

            ' The lock lets one caller at a time start a request and wait for its reply.
            Using TimedLock.Lock(m_SendMessageToServerLockObject, 10)

                'add the parameters in right order:

                threadParams.Add(pPipeName) '0
                threadParams.Add(pMessage) '1
                threadParams.Add(pWaitForResponse) '2
                threadParams.Add("") '3

                Dim newThread = New Threading.Thread(AddressOf SendMessageToPipeServerThread)
                newThread.Name = "SendMessageToPipeServerThread"
                ' A background thread does not keep the process alive, so a worker still blocked
                ' on the pipe ends with the application.
                newThread.IsBackground = True
                newThread.Start(threadParams)

                If pWaitForResponse Then
                    ' On timeout this call returns "", but the worker keeps running and may still
                    ' write the reply into this call's parameters later.
                    If newThread.Join(15 * 1000) Then
                        'thread completed
                        SendMessageToPipeServer = CStr(threadParams(3))
                    End If
                End If

            End Using

        Catch ex As Exception
            LogError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Worker thread: opens the pipe, sends the message and leaves the decoded reply in
    ''' params(3); every failure leaves it "".
    ''' </summary>
    Private Sub SendMessageToPipeServerThread(ByVal pThreadObject As Object)

        Dim pipeHandle As Integer = INVALID_HANDLE_VALUE

        Try

            Dim params As List(Of Object) = CType(pThreadObject, List(Of Object))

            Dim pipeName As String = CType(params(0), String)
            Dim message As String = CType(params(1), String)
            Dim responseRequired As Boolean = CType(params(2), Boolean)

            Dim nCountNamedPipeCallsToServer As Integer = 0

            ' InStr returns 0 when the prefix is absent, so a bare name such as "TaltetraNPC1"
            ' becomes "\\.\pipe\TaltetraNPC1".
            If InStr(pipeName, "\\.\pipe") = 0 Then pipeName = "\\.\pipe\" & pipeName

            'clear previous response before send new request
            params(3) = ""

            'try to open a named pipe; wait for it, if necessary 
            Do


                pipeHandle = CreateFile(pipeName, _
                                GENERIC_READ Or GENERIC_WRITE, _
                                FILE_SHARE_READ Or FILE_SHARE_WRITE, _
                                IntPtr.Zero, _
                                OPEN_EXISTING, _
                                0, _
                                IntPtr.Zero)

                'if the pipe handle is not -1, we succeeded 
                If pipeHandle <> INVALID_HANDLE_VALUE Then Exit Do

                'Exit the loop if an error other than ERROR_PIPE_BUSY occurs. 
                ' GetLastWin32Error is necessary for people who use .NET 2.0 or later, since calls to declared functions are no longer implicitly wrapped 
                ' with a call to GetLastWin32Error by the runtime. 

                Select Case Marshal.GetLastWin32Error
                    ' A successful wait loops back to CreateFile while the count allows.
                    Case ERROR_PIPE_BUSY
                        'pipe instance not opened - will keep trying every 500 ms
                        nCountNamedPipeCallsToServer = nCountNamedPipeCallsToServer + 1
                        'we will try a given number of times - based on connection timeout of sender
                        'have to get a successful outcome - if the parent timesout on waitpipe role then
                        'we can halt the continual calling to the client pipe instance. - in VB6 versionwe did not allow any 
                        'messages thru once vb6 timed out on a Named Pipe Connection Request - for VB6 the max number of tries defaulted to 1
                        'as the value passed to the WSH object was set using One parameter in the senddata call - but if we specified timeout number
                        'then it would try for at least that many times - 
                        'so we need to interpret this as saying try at least this max number of tries
                        If WaitNamedPipe(pipeName, 500) = 1 Then
                            If nCountNamedPipeCallsToServer > 10 Then
                                Exit Do
                            End If

                        Else
                            Thread.Sleep(500) 'wait half  a second before trying again incase a server pipe instance came clear after first connection and reconnection

                            ' The count is checked whether the wait fails or succeeds. Each failed round takes
                            ' at most about one second (500 ms wait plus 500 ms sleep), so 11
                            ' failed rounds stay near 11 seconds, under the caller's 15-second
                            ' join.
                            If nCountNamedPipeCallsToServer > 10 Then
                                'some thing has gone wrong,
                                Exit Do
                            End If
                        End If 'end of call wait - for named pipe
                    ' No pipe by this name exists, so the loop gives up after the first try.
                    Case ERROR_FILE_NOT_FOUND
                        nCountNamedPipeCallsToServer = nCountNamedPipeCallsToServer + 1
                        Thread.Sleep(10) 'wait 10 milliseconds
                        Exit Do
                    Case Else
                        'one other reason that waitpipe call fails and that is for incorrect named pipe name
                        nCountNamedPipeCallsToServer = nCountNamedPipeCallsToServer + 1
                        Thread.Sleep(30) 'wait 30 milliseconds before trying again inncase a server pip instance came clear after first connection and reconnection

                        ' Counts 1 to 3 retry, so there are at most four CreateFile calls, each
                        ' failure followed by a 30 ms sleep.
                        If nCountNamedPipeCallsToServer > 3 Then
                            'some thing has gone wrong,
                            Exit Do
                        End If

                End Select

            Loop

            'If the pipe handle is not opened, done
            If pipeHandle = INVALID_HANDLE_VALUE Then Return

            'breaking up commands using message length will mean server will have to be changed to send back a message length 1st so the
            'WSH app sending also knows when end of message has been reached

            'if message is empty then fine, just a connection check will be performed so will just get able to get the name pipe
            'without any errors, will be key, with message just nothing will happen. 
            If message.Length = 0 Then
                'do nothing, message is empty

            Else


                ' The message is sent only when this check returns 0 or 2; any other value closes
                ' the pipe with no reply, which the caller sees as "".
                Dim sessionIDCaller As Integer = TaltetraCommon.clsVerifyPeer.VerifyNamedPipePeer(pipeHandle)
                If sessionIDCaller = 0 Or sessionIDCaller = 2 Then

                    ' One buffer serves every read; each chunk is copied out by its byte count
                    ' before the next read overwrites it.
                    Dim readBuffer(BUFFER_SIZE - 1) As Byte
                    ' Message read mode makes each TransactNamedPipe or ReadFile return at most
                    ' one server message, with ERROR_MORE_DATA signalling the remainder.
                    Dim mode As Integer = 2 'PIPE_READMODE_MESSAGE
                    Dim nBytesRead As Integer = -1
                    Dim nChunks As Double = 0

                    'pipes do not lend themselves well to a lot of data being sent them at 1 time.
                    'so we break it up into byte chunks here, that will then need to be re-assembled at the other end.
                    Dim MessageBuffer() As Byte = System.Text.Encoding.UTF8.GetBytes(message)

                    Dim retry As Boolean = False

                    Dim messageFromServer As New List(Of Byte)

                    nChunks = (MessageBuffer.Length * 1.0) / (BUFFER_SIZE * 1.0)

                    'set up the mode of the pipe
                    SetNamedPipeHandleState(pipeHandle, mode, 0, 0)

                    'TransactNamedPipe writes and then reads
                    If TransactNamedPipe(pipeHandle, MessageBuffer(0), MessageBuffer.Length, readBuffer(0), readBuffer.Length, nBytesRead, 0) Then

                        retry = False

                        'retrun here and store the incoming message - until we get an end of message marker?
                        'continue to read until finished that message up to some Tag then add
                        Dim Retval(nBytesRead - 1) As Byte
                        System.Array.Copy(readBuffer, Retval, nBytesRead)
                        messageFromServer.AddRange(Retval)

                        'at the moment with named pipes they will read 1 message at a time
                        'so just keep trying to read the next message until it fails, or we receive a message with an end of message marker?
                        'or indication that more is conming 

                        'keep on readind each time we get bufer full until we hit end of message?
                    Else
                        ' &HEA is ERROR_MORE_DATA: the reply is larger than the buffer, the buffer
                        ' already holds its first part and the rest must come from ReadFile.
                        If Marshal.GetLastWin32Error = &HEA Then
                            'more data is avilable
                            Dim Retval(nBytesRead - 1) As Byte
                            System.Array.Copy(readBuffer, Retval, nBytesRead)
                            messageFromServer.AddRange(Retval)

                            ' Keeps reading while ReadFile reports more data; a success appends
                            ' the last part and ends the loop, and any other error ends it with
                            ' what was gathered so far.
                            Do
                                'more data is avilable
                                If ReadFile(pipeHandle, readBuffer(0), readBuffer.Length, nBytesRead, 0) <> 0 Then
                                    retry = False
                                    'resilt success we can exit - this was last part of message
                                    Dim RetVal2(nBytesRead - 1) As Byte
                                    System.Array.Copy(readBuffer, RetVal2, nBytesRead)
                                    messageFromServer.AddRange(RetVal2)
                                Else
                                    If Marshal.GetLastWin32Error = &HEA Then
                                        retry = True
                                        'more data is avilable
                                        Dim Retval2(nBytesRead - 1) As Byte
                                        System.Array.Copy(readBuffer, Retval2, nBytesRead)
                                        messageFromServer.AddRange(Retval2)
                                    Else
                                        'some other error
                                        retry = False
                                    End If
                                End If

                            Loop Until retry = False

                        End If
                    End If

                    'convert byte array messageFromserver to readable string
                    'as named Pipe has received some sort of responce from server.
                    'and store it so that the calling thread can read it

                    If messageFromServer.Count > 0 Then
                        ' All chunks are decoded together, so a UTF-8 character split across two
                        ' reads still decodes correctly. If nothing arrived, the reply stays "" as
                        ' cleared before sending.
                        params(3) = System.Text.Encoding.UTF8.GetString(messageFromServer.ToArray)
                    End If

                End If

            End If

        Catch ex As Exception

            'we return the undefined value which is = ""
            LogError(ex)

        End Try

        Try
            ' Runs after both the success and failure paths, so the handle is closed before the
            ' thread ends.
            CloseHandle(pipeHandle)
            pipeHandle = INVALID_HANDLE_VALUE
        Catch ex As Exception

        End Try

    End Sub


End Class
