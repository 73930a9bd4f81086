' Shared helpers for file logging, gzip compression of byte arrays and Base64 text, file writing,
' directory copying, file and MSI version lookup, and Terminal Services session queries through
' wtsapi32. Most helpers catch their own exceptions and hand back a fallback instead of throwing:
' the input unchanged, "0", "", False, or nothing at all. The compression helpers work in pairs,
' CompressBytes with DecompressBytes and CompressStringToBase64String with
' DecompressStringToUTF8String. Session data flows from the public GetTS properties to a private
' TSClient function, then through WTSQuerySessionInformation into an API-allocated buffer that is
' marshaled and released with WTSFreeMemory.
Imports System.Runtime.InteropServices

Public Class clsUtils
    ''' <summary>
    ''' Opens the file in append mode on each call, creating it if missing, and writes one line: a
    ''' year-month-day hour:minute:second stamp, a tab, then the text. Any write failure, such as no
    ''' access to the default drive-root path, is swallowed by the empty Catch.
    ''' </summary>
    Public Shared Sub LogToFile(pText As String, Optional pFileName As String = "C:\DebugLog.txt")
        Dim lStreamWriter As IO.StreamWriter = Nothing
        Try
            lStreamWriter = IO.File.AppendText(pFileName)
            lStreamWriter.AutoFlush = True
            lStreamWriter.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & ControlChars.Tab & pText)
        Catch ex As Exception
        Finally
            ' The writer is closed in Finally so the file handle is released even when the write
            ' failed.
            If lStreamWriter IsNot Nothing Then
                lStreamWriter.Close()
                lStreamWriter.Dispose()
            End If
        End Try
    End Sub

    Public Shared Sub DebugToFile(pText As String)
        ' Logging is switched on only by the presence of the marker file, so creating or deleting
        ' that file toggles output without a restart.
        If IO.File.Exists("C:\TaltetraLoggingOn.txt") Then
            LogToFile(pText, "C:\TaltetraLogging.txt")
        End If
    End Sub

    Public Shared Function GetFileNameFromFullPath(pFullPathName As String) As String
        Try
            ' InStrRev is 1-based: for "C:\a\b.txt" lPos is 5 and the length is 10, so Right takes
            ' the last 5 characters, "b.txt".
            Dim lPos As Integer = InStrRev(pFullPathName, "\")

            ' lPos is 0 when no backslash is present, so a bare name comes back unchanged; only
            ' the backslash counts as a separator.
            If lPos > 0 Then
                Return Right(pFullPathName, pFullPathName.Length - lPos)
            Else
                Return pFullPathName
            End If
        Catch ex As Exception
            Return pFullPathName
        End Try
    End Function

    ''' <summary>
    ''' Writes one string as UTF-8 bytes and reports the outcome as True or False rather than
    ''' throwing, so callers must check the result.
    ''' </summary>
    Public Shared Function SaveStringArrayToDisk(pFileName As String, pFileData As String, pAppend As Boolean, pAppendVBCRELFtoEnd As Boolean) As Boolean
        Try
            Dim lBytes() As Byte

            If pAppendVBCRELFtoEnd Then
                lBytes = System.Text.Encoding.UTF8.GetBytes(pFileData & Environment.NewLine)
            Else
                lBytes = System.Text.Encoding.UTF8.GetBytes(pFileData)
            End If

            ' Append creates a missing file and writes at its end, while Create truncates an
            ' existing file; FileShare.Read lets other readers open the file during the write.
            If pAppend Then
                Using fs As New IO.FileStream(pFileName, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read)
                    fs.Write(lBytes, 0, lBytes.Length)
                End Using
            Else
                Using fs As New IO.FileStream(pFileName, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
                    fs.Write(lBytes, 0, lBytes.Length)
                End Using
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function GetMyDocumentsLocation() As String
        '::Get Windows Vista/7 My Document Directory
        Return Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments)
    End Function

    ''' <summary>
    ''' Returns the gzip bytes, or the input array unchanged if anything fails, so the result alone
    ''' does not show whether compression happened.
    ''' </summary>
    Public Shared Function CompressBytes(pBytes() As Byte) As Byte()
        Dim lCompressBytes() As Byte

        Dim lOutMemoryStream As IO.MemoryStream = Nothing
        Dim lGZipOutputStream As IO.Compression.GZipStream = Nothing

        Try
            lOutMemoryStream = New IO.MemoryStream()
            lGZipOutputStream = New IO.Compression.GZipStream(lOutMemoryStream, IO.Compression.CompressionMode.Compress)
            lGZipOutputStream.Write(pBytes, 0, pBytes.Length)
            ' Closing the GZipStream before ToArray flushes the final block and gzip trailer into
            ' the MemoryStream; reading it earlier would give truncated data. ToArray still works
            ' after the MemoryStream is closed.
            lGZipOutputStream.Close()
            lCompressBytes = lOutMemoryStream.ToArray
            lOutMemoryStream.Close()
            lGZipOutputStream.Dispose()

            Return lCompressBytes
        Catch ex As Exception
            Try
                If lOutMemoryStream IsNot Nothing Then lOutMemoryStream.Close()

                If lGZipOutputStream IsNot Nothing Then
                    lGZipOutputStream.Close()
                    lGZipOutputStream.Dispose()
                End If
            Catch ex2 As Exception
            End Try

            Return pBytes
        End Try
    End Function

    ''' <summary>
    ''' Reverses CompressBytes and returns the decompressed bytes; data that is not valid gzip makes
    ''' it return the input unchanged, so uncompressed data passes through as-is.
    ''' </summary>
    Public Shared Function DecompressBytes(pBytes() As Byte) As Byte()
        Dim lGZipInputStream As IO.Compression.GZipStream = Nothing

        Dim lInputMemoryStream As IO.MemoryStream = Nothing

        Try
            lInputMemoryStream = New System.IO.MemoryStream(pBytes)
            lGZipInputStream = New System.IO.Compression.GZipStream(lInputMemoryStream, System.IO.Compression.CompressionMode.Decompress)
            ' Starting at -1 forces the first Read; the loop ends when Read returns 0 at end of
            ' stream.
            Dim lReadCnt As Integer = -1
            ' Starts with one element so UBound is 0; each chunk grows the array by exactly
            ' lReadCnt.
            Dim lBuffer(0) As Byte
            Dim lRead(4095) As Byte
            Do While lReadCnt <> 0
                lReadCnt = lGZipInputStream.Read(lRead, 0, lRead.Length)
                If lReadCnt > 0 Then
                    ReDim Preserve lBuffer(UBound(lBuffer) + lReadCnt)
                    ' Example: a 10-byte read moves UBound from 0 to 10 and places the chunk at
                    ' indices 0..9; a following 5-byte read makes UBound 15 and fills 10..14, so
                    ' the last slot stays free.
                    Array.ConstrainedCopy(lRead, 0, lBuffer, UBound(lBuffer) - lReadCnt, lReadCnt)
                End If
            Loop
            ' lBuffer keeps one spare byte at its end.
            ReDim Preserve lBuffer(UBound(lBuffer) - 1)

            ' With empty decompressed output the trim above turns UBound 0 into -1, giving a
            ' zero-length array rather than Nothing.
            Return lBuffer
        Catch ex As Exception
            'An exeption has been thrown during decompress - return previous value.
            DecompressBytes = pBytes
        Finally
            ' Cleanup errors are caught here so they do not escape from Finally and replace the
            ' value set in Try or Catch.
            Try
                If lGZipInputStream IsNot Nothing Then
                    lGZipInputStream.Close()
                    lGZipInputStream.Dispose()
                End If

                If lInputMemoryStream IsNot Nothing Then
                    lInputMemoryStream.Close()
                    lInputMemoryStream.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Compresses the UTF-8 bytes of the text and Base64-encodes them so the result is plain ASCII
    ''' text. Both Nothing and "" give "" because VB compares Nothing as equal to an empty string;
    ''' on failure the original text is returned.
    ''' </summary>
    Public Shared Function CompressStringToBase64String(pString As String) As String
        Dim lOutMemoryStream As IO.MemoryStream = Nothing
        Dim lGZipOutputStream As IO.Compression.GZipStream = Nothing

        Try
            If pString = "" Then Return ""
            Dim lBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(pString)

            lOutMemoryStream = New IO.MemoryStream()
            lGZipOutputStream = New IO.Compression.GZipStream(lOutMemoryStream, IO.Compression.CompressionMode.Compress)
            lGZipOutputStream.Write(lBytes, 0, lBytes.Length)
            ' The gzip stream must be closed before ToArray so the trailer is included in the
            ' Base64 output.
            lGZipOutputStream.Close()

            Return Convert.ToBase64String(lOutMemoryStream.ToArray)
        Catch ex As Exception
            Return pString
        Finally
            Try
                If lOutMemoryStream IsNot Nothing Then
                    lOutMemoryStream.Close()
                    lOutMemoryStream.Dispose()
                    lOutMemoryStream = Nothing
                End If

                If lGZipOutputStream IsNot Nothing Then
                    lGZipOutputStream.Close()
                    lGZipOutputStream.Dispose()
                    lGZipOutputStream = Nothing
                End If
            Catch ex2 As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Expects Base64 of gzip-compressed UTF-8 text. Malformed Base64 or non-gzip data makes it
    ''' return the input unchanged, so plain text passes through.
    ''' </summary>
    Public Shared Function DecompressStringToUTF8String(pBase64String As String) As String
        If pBase64String = "" Then Return ""

        Dim lGZipInputStream As IO.Compression.GZipStream = Nothing
        Dim lInputMemoryStream As IO.MemoryStream = Nothing

        Try
            Dim lCompressBytes() As Byte = Convert.FromBase64String(pBase64String)

            lInputMemoryStream = New IO.MemoryStream(lCompressBytes)
            lGZipInputStream = New IO.Compression.GZipStream(lInputMemoryStream, IO.Compression.CompressionMode.Decompress)

            ' ReadToEnd drains the whole decompressed stream and decodes it as UTF-8, the same
            ' encoding CompressStringToBase64String uses.
            Dim lStreamReader As New IO.StreamReader(lGZipInputStream, System.Text.Encoding.UTF8)
            Dim lRet As String = lStreamReader.ReadToEnd
            lStreamReader.Close()
            lStreamReader.Dispose()

            lGZipInputStream.Close()
            lInputMemoryStream.Close()
            lGZipInputStream.Dispose()
            lInputMemoryStream.Dispose()

            Return lRet
        Catch ex As Exception
            Return pBase64String
        Finally
            Try
                If lInputMemoryStream IsNot Nothing Then
                    lInputMemoryStream.Close()
                    lInputMemoryStream.Dispose()
                End If

                If lGZipInputStream IsNot Nothing Then
                    lGZipInputStream.Close()
                    lGZipInputStream.Dispose()
                End If
            Catch ex2 As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Copies the files of each folder first, then recurses into its subfolders, creating each
    ''' destination folder as needed. Without Overwrite, files already present at the destination
    ''' are kept. Any exception silently stops the copy at that point, which can leave a partial
    ''' tree.
    ''' </summary>
    Public Shared Sub CopyDirectory(SourcePath As String, DestPath As String, Optional Overwrite As Boolean = False)
        Try
            Dim SourceDir As New IO.DirectoryInfo(SourcePath)
            Dim DestDir As New IO.DirectoryInfo(DestPath)

            If (SourceDir.Exists) Then
                If DestDir.Parent.Exists Then
                End If
                If (DestDir.Exists = False) Then
                    DestDir.Create()
                End If

                ' Only files directly in this folder are copied here; nested folders are handled
                ' by the recursive loop below, which passes Overwrite down.
                For Each fileTemp As IO.FileInfo In SourceDir.GetFiles

                    If Overwrite Then
                        fileTemp.CopyTo(IO.Path.Combine(DestDir.FullName, fileTemp.Name), True)
                    Else

                        If (IO.File.Exists(IO.Path.Combine(DestDir.FullName, fileTemp.Name))) = False Then
                            fileTemp.CopyTo(IO.Path.Combine(DestDir.FullName, fileTemp.Name), False)
                        End If
                    End If
                Next

                For Each subdirTemp As IO.DirectoryInfo In SourceDir.GetDirectories
                    CopyDirectory(subdirTemp.FullName, IO.Path.Combine(DestDir.FullName, subdirTemp.Name), Overwrite)
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the version digits as one string with no separators. Missing files, names under four
    ''' characters and errors give "0"; for .msi files the result is "" if the worker thread has not
    ''' finished within the wait.
    ''' </summary>
    Public Shared Function GetFileVersion(pFilename As String) As String
        If pFilename.Length < 4 Then Return "0"

        Try
            ' ToUpper makes the extension check case-insensitive.
            If pFilename.Substring(pFilename.Length - 4, 4).ToUpper = ".MSI" Then
                'it is a MSI-File

                Dim lThread As New Threading.Thread(AddressOf GetFileVersionMSIthread)
                ' The list is shared with the worker thread: slot 0 receives the result and slot 1
                ' carries the path. Slot 0 starts as "", which is what the caller gets on a
                ' timeout.
                Dim lObj As New List(Of String)

                lObj.Add("")
                lObj.Add(pFilename)
                ' As a background thread, the worker does not keep the process alive if it hangs
                ' inside the installer call.
                lThread.IsBackground = True
                lThread.Start(lObj)
                ' Waits at most 3000 ms. After a timeout the thread keeps running and may still
                ' write slot 0, but this call has already returned.
                lThread.Join(3000)

                Return lObj(0)
            Else
                If IO.File.Exists(pFilename) Then
                    Dim lVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(pFilename)
                    Return lVersionInfo.FileMajorPart.ToString & lVersionInfo.FileMinorPart.ToString & lVersionInfo.FilePrivatePart.ToString
                Else
                    Return "0"
                End If
            End If
        Catch ex As Exception
            Return "0"
        End Try
    End Function

    ''' <summary>
    ''' Runs on the thread started by GetFileVersion and reports through pObj(0) instead of a return
    ''' value. The missing-file check, the normal path and the Catch each store a value there.
    ''' </summary>
    Private Shared Sub GetFileVersionMSIthread(pObj As List(Of String))
        Try
            If IO.File.Exists(pObj(1)) = False Then
                pObj(0) = "0"
                Return
            End If

            ' Late-bound COM automation of Windows Installer; OpenDatabase with mode 0 opens the
            ' package read-only.
            Dim lWindowsInstaller As Object = CreateObject("WindowsInstaller.Installer")
            Dim lView As Object = Nothing
            Dim lRecord As Object = Nothing
            Dim lQuery As Object = Nothing

            Dim lDataBase As Object = lWindowsInstaller.OpenDatabase(pObj(1), 0)
            ' The Property table holds name/value rows, and StringData(2) below is the Value
            ' column of the ProductVersion row.
            lQuery = "SELECT * FROM Property WHERE Property = 'ProductVersion'"
            lView = lDataBase.OpenView(lQuery)
            lView.Execute()
            lRecord = lView.Fetch
            ' Dots are removed, so a ProductVersion of 2.1.7 becomes "217". If no row matches,
            ' Fetch returns Nothing and the resulting error stores "0".
            pObj(0) = lRecord.StringData(2).ToString.Replace(".", "")
            lView.close()

            ' Kept in its own Try so a failure while releasing installer handles does not
            ' overwrite the version already stored.
            Try
                WindowsApi.Msi.MsiCloseAllHandles()
                lView = Nothing
            Catch ex As Exception
            End Try
        Catch ex As Exception
            pObj(0) = "0"
        End Try
    End Sub

    ' Declare the API call. Options passed to SQSI tell it what we want to discover.
    <DllImport("wtsapi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function WTSQuerySessionInformation(ByVal hServer As Integer,
                    ByVal SessionId As Integer,
                    ByVal InfoClass As WTS_INFO_CLASS,
                    ByRef ppBuffer As IntPtr,
                    ByRef pCount As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns the client computer name of the current session, or the local machine name if the
    ''' query fails or throws.
    ''' </summary>
    Private Shared Function TSClientHostName() As String
        ' Create some variables
        Dim sHostName As String = Environment.MachineName
        Dim pHostName As IntPtr = IntPtr.Zero, dwReturned As Integer = 0
        ' Make the call
        Try
            ' IntPtr.Zero selects the local server and -1 the current session. A nonzero return
            ' means success, and the out pointer then refers to a buffer allocated by the API.
            If WTSQuerySessionInformation(IntPtr.Zero, -1, WTS_INFO_CLASS.WTSClientName, pHostName, dwReturned) > 0 Then
                sHostName = Marshal.PtrToStringAuto(pHostName)

                Return sHostName
            End If
        Catch ex As Exception
        End Try

        ' Buffers returned by WTSQuerySessionInformation are released with WTSFreeMemory.
        If pHostName <> IntPtr.Zero Then WindowsApi.Wtsapi32.WTSFreeMemory(pHostName)

        Return sHostName
    End Function

    ''' <summary>
    ''' Returns "" when the user name cannot be read.
    ''' </summary>
    Private Shared Function TSClientUserName() As String
        ' Create some variables
        Dim sUserName As String = "", pUserName As IntPtr = IntPtr.Zero, dwReturned As Integer = 0
        ' Make the call
        Try
            If WTSQuerySessionInformation(IntPtr.Zero, -1, WTS_INFO_CLASS.WTSUserName, pUserName, dwReturned) > 0 Then
                sUserName = Marshal.PtrToStringAuto(pUserName)
            End If
        Catch ex As Exception
        End Try

        If pUserName <> IntPtr.Zero Then WindowsApi.Wtsapi32.WTSFreeMemory(pUserName)

        Return sUserName
    End Function

    Private Shared Function TSClientAddress() As String
        ' Create some variables
        Dim sIp As String = "", pIp As IntPtr = IntPtr.Zero, dwReturned As Integer = 0
        ' Make the call
        Try
            If WTSQuerySessionInformation(IntPtr.Zero, -1, WTS_INFO_CLASS.WTSClientAddress, pIp, dwReturned) > 0 Then
                Dim tCA As WtsClientAddress = DirectCast(Marshal.PtrToStructure(pIp, GetType(WtsClientAddress)), WtsClientAddress)
                sIp += tCA.Address(2) & "." & tCA.Address(3) & "." & tCA.Address(4) & "." & tCA.Address(5)
            End If
        Catch ex As Exception
        End Try

        If pIp <> IntPtr.Zero Then WindowsApi.Wtsapi32.WTSFreeMemory(pIp)

        Return sIp
    End Function

    ' Detect if this application instance is running Terminal Services
    Private Shared Function TSClientType() As Integer
        ' Create some variables
        Dim iType As Integer = -1, pType As IntPtr = IntPtr.Zero, dwReturned As Integer = 0
        ' Make the call
        Try
            ' -1 remains when the call fails. Otherwise the 32-bit protocol type is read, where 0
            ' means the console and 2 means RDP.
            If WTSQuerySessionInformation(IntPtr.Zero, -1, WTS_INFO_CLASS.WTSClientProtocolType, pType, dwReturned) > 0 Then
                iType = Marshal.PtrToStructure(pType, GetType(Integer))
            End If
        Catch ex As Exception
        End Try
        ' Let’s free the memory we allocated in the unmanaged memory hole, shall we? (just in case it was used)
        If pType <> IntPtr.Zero Then WindowsApi.Wtsapi32.WTSFreeMemory(pType)

        Return iType
    End Function

    ' Use the session ID returned from the SQSI API call. The active console session when on RDP client 
    Private Shared Function TSClientSessionID() As Integer
        ' Create some variables
        Dim iSessId As Integer = WindowsApi.Kernel32.WTSGetActiveConsoleSessionId(), pSessId As IntPtr = IntPtr.Zero, dwReturned As Integer = 0
        ' Make the call
        Try
            ' The fallback is the active console session id; it is replaced by the id of the
            ' session this process runs in when the query succeeds.
            If WTSQuerySessionInformation(IntPtr.Zero, -1, WTS_INFO_CLASS.WTSSessionId, pSessId, dwReturned) > 0 Then
                iSessId = Marshal.PtrToStructure(pSessId, GetType(Integer))
            End If
        Catch ex As Exception
        End Try
        ' Let’s free the memory we allocated in the unmanaged memory hole, shall we? (just in case it was used)
        If pSessId <> IntPtr.Zero Then WindowsApi.Wtsapi32.WTSFreeMemory(pSessId)

        Return iSessId
    End Function

    ''' <summary>
    ''' Each read of these properties queries the session again. Nothing is cached, so the values
    ''' reflect the session at the time of the read.
    ''' </summary>
    Public Shared ReadOnly Property GetTSClientType() As Integer
        Get
            Return TSClientType()
        End Get
    End Property

    Public Shared ReadOnly Property GetTSClientAddress() As String
        Get
            Return TSClientAddress()
        End Get
    End Property

    Public Shared ReadOnly Property GetTSClientUsername() As String
        Get
            Return TSClientUserName()
        End Get
    End Property

    Public Shared ReadOnly Property GetTSClientHostname() As String
        Get
            Return (TSClientHostName())
        End Get
    End Property

    Public Shared ReadOnly Property GetTSClientSessionID() As Integer
        Get
            Return (TSClientSessionID())
        End Get
    End Property

    ''' <summary>
    ''' Plain holder for one session's id, station name and connection state as text, with no
    ''' behavior of its own.
    ''' </summary>
    Public Class clsSessionInfo
        Public SessionID As Integer
        Public StationName As String
        Public ConnectionState As String
    End Class

#Region "Declarations"

    ''' <summary>
    ''' Flag values combine with Or; for example, VMRead Or QueryInformation is &amp;H410. The All
    ''' value contains every other listed right.
    ''' </summary>
    <Flags>
    Public Enum ProcessAccessFlags As UInteger
        All = &H1F0FFF
        Terminate = &H1
        CreateThread = &H2
        VMOperation = &H8
        VMRead = &H10
        VMWrite = &H20
        DupHandle = &H40
        SetInformation = &H200
        QueryInformation = &H400
        Synchronize = &H100000
    End Enum

    <Flags>
    Public Enum SnapshotFlags As Integer
        HeapList = &H1
        Process = &H2
        Thread = &H4
        [Module] = &H8
        Module32 = &H10
        Inherit = &H80000000
        ''' <summary>
        ''' 31 is 1+2+4+8+16, the five inclusion flags, without Inherit.
        ''' </summary>
        All = 31
    End Enum

#End Region

    ''' <summary>
    ''' Field count and order must match the native structure because the marshaler lays fields out
    ''' sequentially; each LPWStr field marshals as a pointer to a UTF-16 string.
    ''' </summary>
    Public Structure USER_INFO_10
        <MarshalAs(UnmanagedType.LPWStr)> Public usri10_name As String   ' string must be the first element in this structute
        <MarshalAs(UnmanagedType.LPWStr)> Public usri10_comment As String
        <MarshalAs(UnmanagedType.LPWStr)> Public usri10_usr_comment As String
        <MarshalAs(UnmanagedType.LPWStr)> Public usri10_full_name As String
    End Structure

    ' Declare what we are going to find out. These option are for WTSQuerySessionInformation.
    Private Enum WTS_INFO_CLASS
        ''' <summary>
        ''' Values are implicit and count up from 0, so this order must match the native
        ''' enumeration: WTSSessionId is 4, WTSUserName 5, WTSClientName 10, WTSClientAddress 14 and
        ''' WTSClientProtocolType 16.
        ''' </summary>
        WTSInitialProgram
        WTSApplicationName
        WTSWorkingDirectory
        WTSOEMId
        WTSSessionId
        WTSUserName
        WTSWinStationName
        WTSDomainName
        WTSConnectState
        WTSClientBuildNumber
        WTSClientName
        WTSClientDirectory
        WTSClientProductId
        WTSClientHardwareId
        WTSClientAddress
        WTSClientDisplay
        WTSClientProtocolType
    End Enum

    ' Define the Client Address structure required for WTSQuerySessionInformation.
    Public Structure WtsClientAddress
        ''' <summary>
        ''' AddressFamily comes first and Address second. SizeConst makes the marshaler copy exactly
        ''' 20 inline bytes, matching the native array.
        ''' </summary>
        Public AddressFamily As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public Address() As Byte
    End Structure

End Class
