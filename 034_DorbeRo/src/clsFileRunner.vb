Imports System.IO
Imports System.Threading
Imports Ionic.Zip

''' <summary>
''' The workstation's side of the file jobs: it runs programs for the client, hands files in to a
''' console that collects them and takes in files that a console sends.
''' </summary>
Public Class clsFileRunner
    Private Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' A hand-in whose name ends so tells the console that the user sent nothing.
    ''' </summary>
    Public Const cancelName As String = ".cancel"
    Public Const zipFileExtention As String = ".zip"

    Private m_Done As New ManualResetEvent(False)

    ''' <summary>
    ''' p_Args: command, program to run, its parameters.
    ''' </summary>
    Public Shared Sub RunApp(ByVal p_Args As String())
        Try
            Dim lStart As New ProcessStartInfo(p_Args(1))
            If p_Args.Length > 2 Then lStart.Arguments = p_Args(2)
            lStart.UseShellExecute = False
            lStart.WorkingDirectory = Path.GetDirectoryName(Path.GetFullPath(p_Args(1)))
            Process.Start(lStart)
        Catch ex As Exception
            Log.Error("RunApp: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' COLLECTFILE_WORKSTATION. p_Args: command, language, console address, console port, text
    ''' shown above the file picker. The user picks files; they go to the console zipped as
    ''' "user-id.zip", or a "user-id.cancel" when the user picks nothing.
    ''' </summary>
    Public Sub SendFileToConsole(ByVal p_Args As String())
        Dim lUser As String = Environment.UserName & "-" & Guid.NewGuid.ToString("N")
        Dim lTempFile As String

        Dim lChooser As New FRMSendFile
        lChooser.fileChooser = True
        If p_Args.Length > 4 Then lChooser.chooserText = p_Args(4)

        If lChooser.ShowDialog() = DialogResult.OK Then
            lTempFile = Path.Combine(Path.GetTempPath, lUser & zipFileExtention)
            Using zip As ZipFile = New ZipFile(System.Text.Encoding.UTF8)
                For Each lName As String In lChooser.FileFolderBrowser1.SelectedFilesOrFolders
                    If File.Exists(lName) OrElse Directory.Exists(lName) Then
                        clsUtils.AddToZipRoot(zip, lName)
                    End If
                Next
                zip.Save(lTempFile)
            End Using
        Else
            lTempFile = Path.Combine(Path.GetTempPath, lUser & cancelName)
            File.WriteAllText(lTempFile, "")
        End If
        lChooser.Dispose()

        Try
            Dim lClient As New FileTransferClient.Client
            lClient.RemoteIP = p_Args(2)
            lClient.RemotePort = CInt(p_Args(3))
            lClient.FileName = lTempFile
            lClient.FileNameForServer = Path.GetFileName(lTempFile)
            lClient.TheFileCompleteDelegate = AddressOf TransferComplete
            lClient.Connect()
            If lClient.IsConnected Then
                lClient.Send()
                m_Done.WaitOne(600000)
            End If
            lClient.Cleanup()
        Catch ex As Exception
            Log.Error("SendFileToConsole: " & ex.ToString)
        End Try
        File.Delete(lTempFile)
    End Sub

    ''' <summary>
    ''' SENDFILE_WORKSTATION (and RECEIVEANDRUNASUSER). p_Args: command, console address, console
    ''' port, folder to save to ("." or ".\" is the user's TaltetraDownloads folder), run flag,
    ''' parameters, file to run. The zip the console serves is unpacked there, and the file is run
    ''' when asked.
    ''' </summary>
    Public Sub CollectFileFromConsoleWithDelimitedString(ByVal p_Args As String())
        Try
            Dim lSaveTo As String = p_Args(3)
            If lSaveTo = "" OrElse lSaveTo = "." OrElse lSaveTo = ".\" Then
                lSaveTo = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "TaltetraDownloads")
            End If
            Dim lRecvFolder As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(lRecvFolder)

            Dim lClient As New FileTransferClient.Client
            lClient.RemoteIP = p_Args(1)
            lClient.RemotePort = CInt(p_Args(2))
            lClient.RecvFolder = lRecvFolder & Path.DirectorySeparatorChar
            lClient.TheFileCompleteDelegate = AddressOf TransferComplete
            lClient.Connect()
            If Not lClient.IsConnected OrElse Not m_Done.WaitOne(600000) Then
                lClient.Cleanup()
                Exit Sub
            End If
            lClient.Cleanup()

            Directory.CreateDirectory(lSaveTo)
            For Each lZip As String In Directory.GetFiles(lRecvFolder)
                Using zip As ZipFile = ZipFile.Read(lZip)
                    zip.ExtractAll(lSaveTo, ExtractExistingFileAction.OverwriteSilently)
                End Using
            Next
            Directory.Delete(lRecvFolder, True)

            If p_Args.Length > 6 AndAlso CBool(p_Args(4)) AndAlso p_Args(6) <> "" Then
                RunApp({p_Args(0), Path.Combine(lSaveTo, Path.GetFileName(p_Args(6).Replace("\", "/"))), p_Args(5)})
            End If
        Catch ex As Exception
            Log.Error("CollectFileFromConsoleWithDelimitedString: " & ex.ToString)
        End Try
    End Sub

    Private Sub TransferComplete(ByVal pFileName As String)
        m_Done.Set()
    End Sub
End Class
