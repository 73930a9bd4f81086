' Uninstalls and reinstalls a Windows Installer package as a hidden console job, driven by its
' command line. Main hides the console, splits the arguments and stops services with net.exe. In
' the client case it also finds the product's uninstall command in the registry and runs it
' through msiexec. Unless the second argument asks for removal only, it then installs the MSI
' named by the first argument from the program's own folder, trying up to three times. Every
' external program starts through StartProcess so its command line is logged, and failures are
' logged through log4net rather than raised.
Imports System.Threading
Imports System.ComponentModel
Imports System.Reflection
Imports Microsoft.Win32
Imports log4net

Module modMain
    ''' <summary>
    ''' Logger is named after the type that declares the running method, which is this module.
    ''' </summary>
    Private ReadOnly Logger As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' The whole run sits in one Try, so an exception in any step skips every later step and is
    ''' only logged. Services are stopped and the old product removed before the install starts.
    ''' </summary>
    Sub Main()
        Try
            HideConsoleWindow()
            Dim commandArgs As List(Of String) = GetCommandArgs()
            Thread.Sleep(2000)

            ' With no arguments this is an empty string, so it is logged and then handled as the
            ' server case.
            Logger.InfoFormat("Run: {0}", commandArgs(0))
            ' Only the exact, case-sensitive "TaltetraClientSetup" is treated as the client. Any
            ' other value is handled as the server.
            If commandArgs(0) = "TaltetraClientSetup" Then
                UninstallClient()
            Else
                ' The server branch only stops services. It never calls UninstallTaltetra.
                UninstallServer()
            End If
            ' The second argument must match exactly and case-sensitively; any other value, or no
            ' value, goes on to the install.
            If commandArgs.Count > 1 Then
                If commandArgs(1) = "UninstallOnly" Then
                    ' There are times we just want to uninstall Taltetra Services/Software without writing the registry key to ensure the update service does not run a re-install on next boot.
                    Exit Sub
                End If
            End If
            Thread.Sleep(5000)

            InstallSoftware(commandArgs)
            Logger.Info("Finished auto update")

        Catch ex As Exception
            Logger.Error("Main: ", ex)

        End Try

    End Sub

    ''' <summary>
    ''' Splits the raw command line on single spaces with no quote handling. A value containing
    ''' spaces becomes several items, and two spaces in a row give an empty item. With no arguments,
    ''' Command is empty and the list holds one empty string, so index 0 never fails.
    ''' </summary>
    Private Function GetCommandArgs() As List(Of String)
        Dim cCommandArgs As New List(Of String)
        cCommandArgs.AddRange(Command.Split(New [Char]() {" "c}))
        Return cCommandArgs
    End Function

    ''' <summary>
    ''' Runs the installer until IsExitCodeAnError reports success or three attempts are used. For
    ''' example, 1603 and then 0 stops after attempt 2.
    ''' </summary>
    Private Sub InstallSoftware(commandArgs As List(Of String))
        Dim maxLoop = 3
        Dim iLoop = 0
        ' -1 counts as an error, so the first attempt always runs.
        Dim iExitCode = -1
        While IsExitCodeAnError(iExitCode) AndAlso iLoop < maxLoop
            iLoop = iLoop + 1
            Logger.Info($"Attempt: {iLoop}. Executing Msiexec with {commandArgs(0)}")
            iExitCode = InstallTaltetra(commandArgs(0))
            ' Win32Exception is used only to turn the numeric code into the system's message text
            ' for the log.
            Logger.Info($"Msiexec returned status code: {iExitCode} '{New Win32Exception(iExitCode).Message}'")
            ' The 10-second pause follows every attempt, including a successful last one.
            Thread.Sleep(10000)
        End While
        Logger.InfoFormat("Finished trying to install software (attempts {0}): {1} '{2}'", iLoop, iExitCode, New Win32Exception(iExitCode).Message)
    End Sub

    Private Function IsExitCodeAnError(ByVal exitCode As Integer) As Boolean
        ' Windows Installer uses 0 for success, 1641 for success with a restart started, and 3010
        ' for success needing a restart. All other codes, including -1 and -2 from InstallTaltetra,
        ' cause another attempt.
        Return exitCode <> 0 And exitCode <> 1641 And exitCode <> 3010
    End Function

    ''' <summary>
    ''' Stops the services, pauses, then removes the installed client found in the registry.
    ''' </summary>
    Private Sub UninstallClient()
        Dim bUninstallTaltetraClient As Boolean = True

        'Stop any 3rd party services
        StopGFIService()
        ' True selects the client's own service as the second one to stop.
        StopTaltetraService(True)
        Thread.Sleep(3000)

        'Remove any server files
        UninstallTaltetra(bUninstallTaltetraClient)

    End Sub

    ''' <summary>
    ''' Stops the same third-party service and the server variant of the product service.
    ''' </summary>
    Private Sub UninstallServer()
        'Stop any 3rd party services
        StopGFIService()
        StopTaltetraService(False)
        Thread.Sleep(3000)

    End Sub
    Private Sub HideConsoleWindow()
        SetConsoleWindowVisibility(False, Console.Title)
    End Sub

    ''' <summary>
    ''' Finds the console by its exact title. If no window has that title, the handle is zero and
    ''' nothing changes. Errors such as reading a title with no console attached are logged.
    ''' </summary>
    Private Sub SetConsoleWindowVisibility(ByVal visible As Boolean, ByVal title As String)
        Try
            Dim hWnd As IntPtr = WindowsApi.User32.FindWindow(Nothing, title)
            If hWnd <> IntPtr.Zero Then
                If visible = False Then
                    WindowsApi.User32.ShowWindow(hWnd, WindowsApi.User32.ShowWindowCommands.Hide)
                Else
                    WindowsApi.User32.ShowWindow(hWnd, WindowsApi.User32.ShowWindowCommands.Normal)
                End If
            End If
        Catch e As Exception
            Logger.Error(e)
        End Try
    End Sub

    ''' <summary>
    ''' Runs "net stop" for a single service. A failure to start net.exe is logged and does not stop
    ''' the caller.
    ''' </summary>
    Private Sub StopGFIService()
        Try
            Dim net As Process = New Process()
            net.StartInfo.UseShellExecute = False
            net.StartInfo.CreateNoWindow = False
            net.StartInfo.RedirectStandardOutput = False
            net.StartInfo.Arguments = "stop gfi_evletro12_attservice"
            net.StartInfo.FileName = "net.exe"

            StartProcess(net)

            If Not (net Is Nothing) Then
                ' Waits up to 30 seconds. The timeout result is not checked, so the run continues
                ' even if net.exe is still working.
                net.WaitForExit(30000)
                net.Dispose()
            End If
        Catch e As Exception
            Logger.Error(e)
        End Try

    End Sub

    ''' <summary>
    ''' Each service is stopped in its own Try, so a failure on the first still lets the second be
    ''' stopped.
    ''' </summary>
    Private Sub StopTaltetraService(pClientService As Boolean)
        Try
            Dim net As Process = New Process()
            net.StartInfo.UseShellExecute = False
            net.StartInfo.CreateNoWindow = False
            net.StartInfo.RedirectStandardOutput = False
            net.StartInfo.Arguments = "stop CaldeNex"
            net.StartInfo.FileName = "net.exe"

            StartProcess(net)

            If Not (net Is Nothing) Then
                net.WaitForExit(30000)
                net.Dispose()
            End If
        Catch e As Exception
            Logger.Error(e)
        End Try

        Try
            Dim net As Process = New Process()
            net.StartInfo.UseShellExecute = False
            net.StartInfo.CreateNoWindow = False
            net.StartInfo.RedirectStandardOutput = False
            ' The flag picks which of the two product services is the second one stopped.
            If (pClientService) Then
                net.StartInfo.Arguments = "stop TaltetraClientSVC"
            Else
                net.StartInfo.Arguments = "stop AlroRia"
            End If
            net.StartInfo.FileName = "net.exe"

            StartProcess(net)

            If Not (net Is Nothing) Then
                net.WaitForExit(30000)
                net.Dispose()
            End If
        Catch e As Exception
            Logger.Error(e)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the msiexec exit code, -1 after a timeout or -2 after an exception.
    ''' IsExitCodeAnError treats both of these as errors, so InstallSoftware retries.
    ''' </summary>
    Private Function InstallTaltetra(p_MsiName As String) As Integer
        Try
            Using msiexec As Process = New Process()
            Dim CurDir As [String] = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)
            ' AppDir is the part of the folder path before the first "Updates", found with a
            ' case-sensitive match. For example, "file:\C:\Prog\App\Updates\Bin" becomes
            ' "file:\C:\Prog\App\", and Substring(6) turns that into "C:\Prog\App\". If "Updates"
            ' is absent, the whole path is kept.
            Dim splitToken As [String] = "Updates"
            Dim AppDir As [String] = ""

            'Get the parent directory 
            AppDir = System.Text.RegularExpressions.Regex.Split(CurDir, splitToken)(0).Substring(6)

            ' Stop the process from opening a new window 
            msiexec.StartInfo.UseShellExecute = False
            msiexec.StartInfo.CreateNoWindow = False
            ' BaseDirectory ends with a separator, which gives
            ' "...\Updates\TaltetraClientSetup.msi". /qn runs with no UI, and /norestart suppresses
            ' the reboot.
            msiexec.StartInfo.Arguments = "/i " & Chr(34) & System.AppDomain.CurrentDomain.BaseDirectory & p_MsiName & ".msi" & Chr(34) & " APPDIR=" & Chr(34) & AppDir & Chr(34) & " /norestart /qn"
            msiexec.StartInfo.FileName = "MsiExec.exe"
            msiexec.StartInfo.RedirectStandardOutput = False

            StartProcess(msiexec)
            ' Waits at most 600000 ms, which is ten minutes.
            If msiexec.WaitForExit(600000) Then
                Return msiexec.ExitCode
            Else
                ' A hung installer is killed so the next attempt is not blocked.
                msiexec.Kill()
                Return -1
            End If
            End Using
        Catch e As Exception
            Logger.Error(e)
            Return -2
        End Try

    End Function

    ''' <summary>
    ''' Searches the registry's uninstall entries for the client or server by display name, then
    ''' runs its uninstall string quietly through msiexec. Everything is logged, and nothing is
    ''' raised to the caller.
    ''' </summary>
    Private Sub UninstallTaltetra(p_bUninstallTaltetraClient As Boolean)
        Dim lService As String
        Dim lPath As String
        Dim lVersion As String
        Dim lUninstallString As String
        Dim lCommand As String
        Dim key As RegistryKey
        Dim subkeyName As String
        Dim key2 As RegistryKey
        Try
            lService = ""
            lPath = ""
            lVersion = ""
            lUninstallString = ""
            lCommand = ""
            ' The native uninstall list is searched first. The WOW6432Node list is read only if no
            ' match was found.
            key = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall")
            If (key.GetSubKeyNames().Length > 1) Then
                For Each subkeyName In key.GetSubKeyNames()
                    Try
                        ' Each subkey has its own Try. An entry that cannot be opened or read is
                        ' logged and the scan moves on.
                        key2 = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\" & subkeyName)
                        lPath = CStr(key2.GetValue("InstallLocation"))
                        lVersion = CStr(key2.GetValue("Publisher"))
                        lService = CStr(key2.GetValue("DisplayName"))
                        lVersion = CStr(key2.GetValue("DisplayVersion"))
                        lUninstallString = CStr(key2.GetValue("UninstallString"))

                        If (Not (lService) Is Nothing) Then
                            If p_bUninstallTaltetraClient Then
                                ' DisplayName must equal the product name exactly, case included.
                                If (lService = "Taltetra Client") Then
                                    ' Taltetra Client 
                                    lCommand = lUninstallString
                                End If
                            Else
                                If (lService = "Taltetra Server") Then
                                    ' Taltetra Server
                                    lCommand = lUninstallString
                                End If
                            End If
                        End If
                        key2.Close()
                        ' lCommand keeps its value across iterations, so the first match ends the
                        ' scan.
                        If (lCommand.Length > 0) Then
                            ' exit we have the command
                            Exit For
                        End If
                    Catch e As Exception
                        Logger.Error(e)
                    End Try
                Next
                key.Close()
            End If

            ' Repeats the same scan over the 32-bit view of the uninstall list.
            If (lCommand.Length = 0) Then
                ' Taltetra Client keys are different on 32Bit and 64Bit OS.
                key = Registry.LocalMachine.OpenSubKey("Software\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall")
                If (key.GetSubKeyNames().Length > 1) Then
                    For Each subkeyName In key.GetSubKeyNames()
                        Try
                            key2 = Registry.LocalMachine.OpenSubKey("Software\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall\" & subkeyName)
                            lPath = CStr(key2.GetValue("InstallLocation"))
                            lVersion = CStr(key2.GetValue("Publisher"))
                            lService = CStr(key2.GetValue("DisplayName"))
                            lVersion = CStr(key2.GetValue("DisplayVersion"))
                            lUninstallString = CStr(key2.GetValue("UninstallString"))
                            If (Not (lService) Is Nothing) Then
                                If p_bUninstallTaltetraClient Then
                                    If (lService = "Taltetra Client") Then
                                        ' Taltetra Client
                                        lCommand = lUninstallString
                                    End If
                                Else
                                    If (lService = "Taltetra Server") Then
                                        ' Taltetra Server
                                        lCommand = lUninstallString
                                    End If
                                End If
                            End If
                            key2.Close()
                            If (lCommand.Length > 0) Then
                                ' exit we have the command
                                Exit For
                            End If
                        Catch e As Exception
                            Logger.Error(e)
                        End Try
                    Next
                    key.Close()
                End If
            End If

            ' If neither list has a match, nothing is uninstalled and the caller is not told.
            If (lCommand.Length > 0) Then
                If p_bUninstallTaltetraClient Then
                    ' ToUpper makes the match case-insensitive. An install switch becomes a removal,
                    ' for example "MsiExec.exe /I{ID}" or "MsiExec.exe /X{ID}" becomes " /X{ID}".
                    lCommand = lCommand.ToUpper.Replace("MSIEXEC.EXE /I", " /X").Replace("MSIEXEC.EXE", "")
                Else
                    ' Only the install switch is rewritten here, for example "MSIEXEC.EXE /I{ID}"
                    ' becomes " /x{ID}".
                    lCommand = lCommand.ToUpper.Replace("MSIEXEC.EXE /I", " /x")
                End If
                Dim msiexec As Process = New Process()
                ' Stop the process from opening a new window 
                msiexec.StartInfo.UseShellExecute = False
                msiexec.StartInfo.CreateNoWindow = False
                ' For the client this gives arguments such as " /X{ID} /norestart /qn", so the
                ' product is removed silently with no reboot.
                msiexec.StartInfo.Arguments = lCommand & " /norestart /qn"
                msiexec.StartInfo.FileName = "MsiExec.exe"

                StartProcess(msiexec)

                If Not (msiexec Is Nothing) Then
                    ' Waits up to two minutes. The result is not checked before moving on.
                    msiexec.WaitForExit(120000)
                    msiexec.Dispose()
                End If

                ' Ensure any left over stuff is removed.
                Try

                    ' Runs hidden, and any exception from it is discarded so it cannot affect the
                    ' run.
                    Shell("net stop imperoinjdrv", AppWinStyle.Hide)

                Catch e As Exception
                End Try
            End If

        Catch e As Exception
            Logger.Error(e)
        End Try
    End Sub

    ''' <summary>
    ''' Every external command passes through here, so the log shows each program and its arguments
    ''' before it starts. Start raises if the program cannot be launched, and each caller catches
    ''' and logs that.
    ''' </summary>
    Private Sub StartProcess(nProcess As Process)
        Logger.InfoFormat("Run: {0} {1}", nProcess.StartInfo.FileName, nProcess.StartInfo.Arguments)
        nProcess.Start()
    End Sub

End Module
