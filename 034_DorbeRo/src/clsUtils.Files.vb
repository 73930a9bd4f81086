' Reads, writes and logs files, gzip-compresses bytes and strings, copies folders, adds files to a
' zip archive, reads file versions and shrinks images, all as shared helpers on clsUtils. Most
' methods catch every exception and return a fallback instead, such as a one-byte array, the input
' unchanged, False, "0" or nothing at all, so callers must check those values rather than expect
' errors. The compressors are meant to be paired with their decompressors: CompressBytes with
' DecompressBytes, and CompressStringToBase64String with DecompressStringToUTF8String. Each
' decompressor hands its input back unchanged when it cannot decode it, which also carries the
' compressor's own fallback of returning its input straight through.
Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Forms
Imports TaltetraControlLibrary

Partial Public Class clsUtils

    ''' <summary>
    ''' Returns the whole file, or a one-element array holding a zero byte when the file does not
    ''' exist or ReadAllBytes throws, so a missing file never gives an empty array.
    ''' </summary>
    Public Shared Function GetFileDataIntoByteArray(ByVal pFileName As String) As Byte()
        Try
            ' An upper bound of 0 means one element, and that single zero byte stays the result
            ' unless ReadAllBytes replaces it.
            Dim bytes(0) As Byte
            Try

                If System.IO.File.Exists(pFileName) Then
                    bytes = System.IO.File.ReadAllBytes(pFileName)
                End If
                Return bytes
            Catch ex As Exception
                Return bytes
            End Try
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Decodes the bytes as UTF-8, so a missing file yields a one-character string holding U+0000,
    ''' because of the single zero byte above; a failure while decoding yields "".
    ''' </summary>
    Public Shared Function GetFileDataIntoString(ByVal pFileName As String) As String
        Try
            'get the data into a byte array
            Dim bytes As Byte() = GetFileDataIntoByteArray(pFileName)
            Return System.Text.Encoding.UTF8.GetString(bytes)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Appends one line made of a yyyy-MM-dd HH:mm:ss timestamp, a tab and pText. The file is
    ''' opened and closed on every call, so each line is on disk when the call returns. Any failure,
    ''' such as no write access to the path, is swallowed and the line is lost.
    ''' </summary>
    Public Shared Sub LogToFile(ByVal pText As String, Optional ByVal pFileName As String = "C:\DebugLog.txt")
        Dim logwriter As StreamWriter = Nothing
        Try
            logwriter = System.IO.File.AppendText(pFileName)
            logwriter.AutoFlush = True
            logwriter.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & pText)
        Catch ex As Exception
        Finally
            ' Only a writer that was actually opened is closed; if AppendText threw, logwriter is
            ' still Nothing.
            If logwriter IsNot Nothing Then
                logwriter.Close()
                logwriter.Dispose()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' The marker file is checked on every call, so creating or deleting it switches logging on or
    ''' off without a restart.
    ''' </summary>
    Public Shared Sub DebugToFile(ByVal pText As String)
        If System.IO.File.Exists("C:\TaltetraLoggingOn.txt") Then
            LogToFile(pText, "C:\TaltetraLogging.txt")
        End If
    End Sub

    ''' <summary>
    ''' Cuts at the last backslash. For "C:\a\b.txt", InStrRev gives 5 (1-based) and the length is
    ''' 10, so Right(…, 5) returns "b.txt". A path with no backslash, including one using only
    ''' forward slashes, comes back whole, and a trailing backslash gives "".
    ''' </summary>
    Public Shared Function GetFileNameFromFullPath(ByVal pFullPathName As String) As String
        Try
            Dim pos As Integer = InStrRev(pFullPathName, "\")
            If pos > 0 Then
                Return Right(pFullPathName, pFullPathName.Length - pos)
            Else
                Return pFullPathName
            End If
        Catch ex As Exception
            Return pFullPathName
        End Try
    End Function

    ''' <summary>
    ''' Writes pFileData as UTF-8 with no byte-order mark, optionally followed by
    ''' Environment.NewLine. pAppend chooses FileMode.Append, which creates or extends the file,
    ''' over FileMode.Create, which creates or truncates it. FileShare.Read lets other readers open
    ''' the file during the write. Any exception, such as a missing folder, returns False.
    ''' </summary>
    Public Shared Function SaveStringArrayToDisk(ByVal pFileName As String, pFileData As String, pAppend As Boolean, pAppendVBCRELFtoEnd As Boolean) As Boolean
        Try
            Dim bytes() As Byte

            If (pAppendVBCRELFtoEnd) Then
                bytes = System.Text.Encoding.UTF8.GetBytes(pFileData + Environment.NewLine)
            Else
                bytes = System.Text.Encoding.UTF8.GetBytes(pFileData)
            End If

            If pAppend Then
                Using writer As New FileStream(pFileName, FileMode.Append, FileAccess.Write, FileShare.Read)
                    writer.Write(bytes, 0, bytes.Length)
                End Using

            Else
                Using writer As New FileStream(pFileName, FileMode.Create, FileAccess.Write, FileShare.Read)
                    writer.Write(bytes, 0, bytes.Length)
                End Using
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' SpecialFolder.Personal is the current user's Documents folder; "" is returned on failure.
    ''' </summary>
    Public Shared Function GetMyDocumentsLocation() As String
        Try
            Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Gzip-compresses pBytes in memory. On any failure it returns pBytes itself, so callers may
    ''' receive uncompressed data; DecompressBytes then returns that data unchanged as well.
    ''' </summary>
    Public Shared Function CompressBytes(ByVal pBytes() As Byte) As Byte()
        Dim objMemoryStreamOut As MemoryStream = Nothing
        Dim objZipStream As GZipStream = Nothing

        Try
            objMemoryStreamOut = New MemoryStream()
            objZipStream = New GZipStream(objMemoryStreamOut, CompressionMode.Compress)
            objZipStream.Write(pBytes, 0, pBytes.Length)
            ' The gzip stream must be closed before ToArray so that its last compressed block and
            ' trailer are written. ToArray still works after this Close has also closed the
            ' MemoryStream.
            objZipStream.Close()

            CompressBytes = objMemoryStreamOut.ToArray

            objMemoryStreamOut.Close()
            objZipStream.Dispose()
        Catch ex As Exception
            'better to return unzipped than to return nothing
            Try
                If objMemoryStreamOut IsNot Nothing Then
                    objMemoryStreamOut.Close()

                End If
                If objZipStream IsNot Nothing Then
                    objZipStream.Close()
                    objZipStream.Dispose()
                End If
            Catch ex1 As Exception
            End Try
            CompressBytes = pBytes
        End Try

    End Function

    ''' <summary>
    ''' Reads the gzip data in chunks and grows outBytes by each chunk. Starting from an empty array
    ''' (UBound -1), a first read of 100 bytes ReDims to UBound 99 and copies at offset 0. A second
    ''' read of 50 ReDims to UBound 149 and copies at 150 - 50 = 100. Data that is not gzip makes
    ''' GZipStream throw, and the input is returned unchanged.
    ''' </summary>
    Public Shared Function DecompressBytes(ByVal pBytes() As Byte) As Byte()
        Dim objZipStream As GZipStream = Nothing
        Dim objMemoryStreamOut As MemoryStream = Nothing


        Try
            objMemoryStreamOut = New MemoryStream(pBytes)
            objZipStream = New GZipStream(objMemoryStreamOut, CompressionMode.Decompress)

            Dim totalCount As Integer = -1
            Dim outBytes(-1) As Byte
            ' The chunk size equals the compressed length, so a highly compressible input is read
            ' in many chunks, and each chunk reallocates outBytes.
            Dim readBuffer(pBytes.Length - 1) As Byte

            ' Read returns 0 only at the end of the stream. totalCount starts at -1 so that the
            ' loop body runs at least once.
            Do Until totalCount = 0
                'loop to read in the data until we have all of it
                totalCount = objZipStream.Read(readBuffer, 0, readBuffer.Length)
                If totalCount > 0 Then


                    ReDim Preserve outBytes(UBound(outBytes) + totalCount)
                    Array.ConstrainedCopy(readBuffer, 0, outBytes, UBound(outBytes) + 1 - totalCount, totalCount)

                End If

            Loop

            Return outBytes
        Catch ex As Exception
            'better to return zipped than to return nothing
            DecompressBytes = pBytes
        Finally
            ' Runs after both the normal Return and the fallback, so the streams are released in
            ' every case.
            Try
                If objZipStream IsNot Nothing Then
                    objZipStream.Close()
                    objZipStream.Dispose()
                End If
                If objMemoryStreamOut IsNot Nothing Then
                    objMemoryStreamOut.Close()
                    objMemoryStreamOut.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Returns "" for Nothing as well as for "", since VB's = treats Nothing as an empty string.
    ''' Otherwise the UTF-8 bytes are gzipped and Base64-encoded. On failure the original text is
    ''' returned, and DecompressStringToUTF8String hands such text back unchanged once its own
    ''' Base64 or gzip decoding fails.
    ''' </summary>
    Public Shared Function CompressStringToBase64String(ByVal pString As String) As String
        Dim objMemoryStreamOut As MemoryStream = Nothing
        Dim objZipStream As GZipStream = Nothing

        Try
            If pString = "" Then Return ""

            Dim bytes() As Byte


            bytes = System.Text.Encoding.UTF8.GetBytes(pString)

            objMemoryStreamOut = New MemoryStream()
            objZipStream = New GZipStream(objMemoryStreamOut, CompressionMode.Compress)

            objZipStream.Write(bytes, 0, bytes.Length)
            objZipStream.Close()  ' We need to close so we write the file and stream end byte

            CompressStringToBase64String = Convert.ToBase64String(objMemoryStreamOut.ToArray)

        Catch ex As Exception
            'if an error happened the return the original string
            'it will take longer but will work
            CompressStringToBase64String = pString
        Finally
            ' Closing and disposing these streams a second time is harmless, so this block can run
            ' even after the success path has already closed the gzip stream.
            Try
                If objMemoryStreamOut IsNot Nothing Then
                    objMemoryStreamOut.Close()
                    objMemoryStreamOut.Dispose()
                    objMemoryStreamOut = Nothing
                End If
                If objZipStream IsNot Nothing Then
                    objZipStream.Close()
                    objZipStream.Dispose()
                    objZipStream = Nothing
                End If
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Reverses CompressStringToBase64String in three steps: Base64 to bytes, gunzip, then UTF-8
    ''' text through StreamReader.ReadToEnd. Nothing or "" returns "", and input that is not valid
    ''' Base64 or not gzip data is returned as given.
    ''' </summary>
    Public Shared Function DecompressStringToUTF8String(ByVal pBase64String As String) As String
        If pBase64String = "" Then Return ""

        Dim objMemoryStreamOut As MemoryStream = Nothing
        Dim objZipStream As GZipStream = Nothing

        Try
            Dim bytes() As Byte = Convert.FromBase64String(pBase64String)
            objMemoryStreamOut = New MemoryStream(bytes)


            objZipStream = New GZipStream(objMemoryStreamOut, CompressionMode.Decompress)

            'This is extremelt important as this is the real meat of the process
            ' we use the ENCODING to ensure that the string is turned back to text properly
            Dim strReader As New StreamReader(objZipStream, System.Text.Encoding.UTF8)
            Dim str As String = strReader.ReadToEnd
            strReader.Close()
            strReader.Dispose()

            objZipStream.Close()
            objMemoryStreamOut.Close()
            objZipStream.Dispose()
            objMemoryStreamOut.Dispose()

            Return str
        Catch ex As Exception
            'if an error happened the return the original string
            'it will take longer but will work
            Return pBase64String
        Finally
            Try
                If objMemoryStreamOut IsNot Nothing Then
                    objMemoryStreamOut.Close()
                    objMemoryStreamOut.Dispose()
                End If
                If objZipStream IsNot Nothing Then
                    objZipStream.Close()
                    objZipStream.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Function


    ''' <summary>
    ''' Copies SourcePath's files and then recurses into each subfolder, depth first; with Overwrite
    ''' False, files that already exist at the destination are kept. A missing source does nothing.
    ''' An exception stops the copy of the folder where it happens, but it is caught inside that
    ''' call, so the parent goes on with its next subfolder.
    ''' </summary>
    Public Shared Sub CopyDirectory(ByVal SourcePath As String, ByVal DestPath As String, Optional ByVal Overwrite As Boolean = False)
        Try
            Dim SourceDir As New IO.DirectoryInfo(SourcePath)
            Dim DestDir As New IO.DirectoryInfo(DestPath)
            If SourceDir.Exists Then
                If Not DestDir.Parent.Exists Then
                End If
                ' DirectoryInfo.Create also creates any missing parent folders of DestPath.
                If Not DestDir.Exists Then
                    ' Create the destination directory
                    DestDir.Create()
                End If
                ' Copy all the files
                For Each fi As IO.FileInfo In SourceDir.GetFiles
                    If Overwrite Then
                        ' Copy the file, overwriting if it is already there
                        fi.CopyTo(IO.Path.Combine(DestDir.FullName, fi.Name), True)
                    Else
                        ' Copy the file, skip if it is already there
                        If Not IO.File.Exists(IO.Path.Combine(DestDir.FullName, fi.Name)) Then
                            fi.CopyTo(IO.Path.Combine(DestDir.FullName, fi.Name), False)
                        End If
                    End If
                Next
                ' Recurse
                For Each SourceSubDir As IO.DirectoryInfo In SourceDir.GetDirectories
                    CopyDirectory(SourceSubDir.FullName, IO.Path.Combine(DestDir.FullName, SourceSubDir.Name), Overwrite)
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds a selected file, or a folder with what it holds, to the archive's root under its own
    ''' name or, when the archive already holds one of that name (the same name in another folder),
    ''' as "name (2).ext", "name (3).ext", ..., so that both are sent.
    ''' </summary>
    Public Shared Sub AddToZipRoot(ByVal pZip As Ionic.Zip.ZipFile, ByVal pPath As String)
        Dim lFolder As Boolean = Directory.Exists(pPath)
        ' Folders keep their whole name as the stem, so a folder named "my.data" becomes "my.data
        ' (2)" rather than "my (2).data".
        Dim lExtension As String = If(lFolder, "", Path.GetExtension(pPath))
        Dim lOwnName As String = Path.GetFileName(pPath)
        Dim lName As String = lOwnName
        Dim lCopy As Integer = 1
        ' A folder's entry is its name followed by "/".
        Do While pZip.ContainsEntry(lName & If(lFolder, "/", ""))
            lCopy += 1
            ' The stem is the own name minus its extension. If "report.pdf" is taken this gives
            ' "report (2).pdf", then "report (3).pdf"; the counter restarts at 2 on every call.
            lName = lOwnName.Substring(0, lOwnName.Length - lExtension.Length) & " (" & lCopy & ")" & lExtension
        Loop
        If lFolder Then
            pZip.AddDirectory(pPath, lName)
        ElseIf lCopy = 1 Then
            pZip.AddFile(pPath, ".")
        Else
            ' AddFile keeps the file's own name; this entry reads the file when the archive is saved.
            pZip.AddEntry(lName, Function(n) File.OpenRead(pPath), Sub(n, s) s.Dispose())
        End If
    End Sub

    Public Shared Function GetFileVersion(pFilename As String) As String

        If pFilename.Length < 4 Then Return "0"

        Try
            If (pFilename.Substring(pFilename.Length - 4, 4).ToUpper = ".MSI") Then

                If Not File.Exists(pFilename) Then Return "0"

                'Use WindowsInstaller Object 
                Dim installer As Object
                ' The calls on these Object variables are late-bound and resolved at run time. The
                ' 0 passed to OpenDatabase opens the package read-only.
                installer = CreateObject("WindowsInstaller.Installer")
                Dim Database As Object = Nothing
                Dim View As Object = Nothing
                Try
                    Database = installer.OpenDatabase(pFilename, 0)
                    Dim SQL As String = "SELECT * FROM Property WHERE Property = 'ProductVersion'"
                    View = Database.OpenView(SQL)
                    View.Execute()
                    ' StringData(2) is the Value column of the matched Property row. If no row
                    ' matches, Fetch returns Nothing, the call throws, and the outer handler
                    ' returns "0".
                    Dim ProductVersion As String = View.Fetch().StringData(2).ToString.Replace(".", "")

                    Return ProductVersion
                Finally
                    'clean up memory
                    Try
                        ' Each cleanup step has its own Try, so a failure closing the view does
                        ' not skip releasing the handles.
                        If View IsNot Nothing Then View.close()
                    Catch ex As Exception
                    End Try
                    Try
                        WindowsApi.Msi.MsiCloseAllHandles()
                        View = Nothing
                        Database = Nothing
                    Catch ex As Exception
                    End Try
                End Try

            Else
                If File.Exists(pFilename) Then
                    Dim thisExe As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(pFilename)

                    Return thisExe.FileMajorPart.ToString + thisExe.FileMinorPart.ToString + thisExe.FilePrivatePart.ToString
                Else
                    Return "0"
                End If


            End If
        Catch ex As Exception
            Return "0"
        End Try
    End Function

    ''' <summary>
    ''' Fits im inside size while keeping its aspect ratio, by using the smaller of the two scale
    ''' factors. For example, 800x600 into 400x400 gives factors 0.5 and 0.667, so 0.5 is used and
    ''' the result is 400x300. The same instance is returned only when im is strictly smaller than
    ''' size in both dimensions. Otherwise a new Bitmap is returned, even at unchanged size, and im
    ''' is left for the caller.
    ''' </summary>
    Public Shared Function scaleImageDownWtAspectRatio(ByVal im As System.Drawing.Image, ByVal size As System.Drawing.Size) As System.Drawing.Image
        Dim origWidth As Integer = im.Width
        Dim origHeight As Integer = im.Height
        If size.Width > origWidth AndAlso size.Height > origHeight Then
            Return im ' return the original image as no changes are needed
        End If
        Dim ratioW As Single = CSng(size.Width) / CSng(origWidth)
        Dim ratioH As Single = CSng(size.Height) / CSng(origHeight)
        If ratioH < ratioW Then
            ratioW = ratioH
        End If
        origWidth = CInt(origWidth * ratioW)
        origHeight = CInt(origHeight * ratioW)
        Return New System.Drawing.Bitmap(im, origWidth, origHeight)
    End Function

End Class
