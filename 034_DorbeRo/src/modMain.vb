' Entry point for a helper process that takes one Base64-encoded command line, decodes it, and
' dispatches on the first field. It either runs a form, runs a dialog, or gathers data and sends
' the result back over a named pipe. Parsed values are stored in module-level fields such as
' LanguageResources, ColorTintOfUI, MACInstallMode, NumOfClients, allowedToRunAs and messageId, so
' the forms started afterwards can read them. Most replies share one layout: the command name,
' Chr(1), a request id taken from the arguments, Chr(2), then the payload. They go to a pipe
' server whose name ends with the session id. Most failures are swallowed so that the process ends
' quietly instead of crashing.
Imports System.IO
Imports log4net

Module modMain
    ''' <summary>
    ''' Module-wide logger; the nested handler class keeps its own logger for its own type.
    ''' </summary>
    Private ReadOnly Log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ''' <summary>
    ''' Stays Nothing unless a command supplies a language id, either as a Chr(3) prefix on the
    ''' command or as the second field; the dialog helpers call GetPhrase on it.
    ''' </summary>
    Public LanguageResources As LanguageResources.clsLanguageResources
    ''' <summary>
    ''' Created when the module is first used, so any command can send a reply without starting a
    ''' server; StartNamedPipe recreates it only if it has been set to Nothing.
    ''' </summary>
    Public myNamedPipe As clsNamedPipes = New clsNamedPipes(Nothing, 2)
    Public MACInstallMode As Boolean = False
    Public NumOfClients As Integer
    ''' <summary>
    ''' Default tint; the collect and send branches in Main fall back to these exact RGB values when
    ''' the supplied colour cannot be parsed.
    ''' </summary>
    Public ColorTintOfUI As Color = Color.FromArgb(10, 74, 255)

    Public thisParent As frmUtilsParent
    Public isNetworkAvailble As Boolean = True
    Public myIPList As String()
    ''' <summary>
    ''' Set to True only by the BEGINBROADCAST branch of Main.
    ''' </summary>
    Public amInBroadcast As Boolean
    ''' <summary>
    ''' Set to True only by the LOCK branch of Main, before DoAction runs, so the form can already
    ''' see it.
    ''' </summary>
    Public iAmLocked As Boolean
    Public allowedToRunAs As Boolean = True
    ''' <summary>
    ''' Filled from the third field of an AWAITNAMEDPIPECOMMAND command, when one is present.
    ''' </summary>
    Public messageId As String

    ''' <summary>
    ''' Kernel32 high-resolution counter, read into a ULong by reference; SystemUpTime uses it.
    ''' </summary>
    Public Declare Function QueryPerformanceCounter _
                        Lib "Kernel32" (ByRef X As ULong) As Integer

    Public Declare Function QueryPerformanceFrequency _
                        Lib "Kernel32" (ByRef X As ULong) As Integer

    ''' <summary>
    ''' Releases an unmanaged icon handle; IconFromBitmap needs it because Bitmap.GetHicon allocates
    ''' a handle that nothing else frees.
    ''' </summary>
    Private Declare Function DestroyIcon _
                        Lib "user32" (ByVal hIcon As IntPtr) As Boolean

    Public Function SystemUpTime() As ULong
        'returns computer up time in seconds

        Try
            Dim curr As ULong, freq As ULong

            ' The counter is read before the frequency; the two calls are independent, and the
            ' only thing used is the ratio between them.
            QueryPerformanceCounter(curr)
            QueryPerformanceFrequency(freq)

            ' Ticks divided by ticks per second gives seconds as a Double, which CULng then
            ' rounds; for example, 50,000,000 ticks at 10,000,000 per second returns 5.
            Return CULng(curr / freq)

        Catch ex As Exception

            ' Any failure reports an uptime of zero rather than throwing to the caller.
            Return 0

        End Try

    End Function

    ''' <summary>
    ''' Produces a resized icon from a bitmap, returned through the ByRef TargetIcon. A 32x32 source
    ''' with ScaleFactor 1.5 yields a 48x48 canvas, because the Double products are converted to
    ''' Integer when the Size is built.
    ''' </summary>
    Public Sub scaleIcon(ByRef ResourceName As Bitmap, ByVal ScaleFactor As Double, ByRef TargetIcon As Icon)

        'get the bitmap of the icon
        Using thisbitmap As Bitmap = New Bitmap(ResourceName)
            ' Scales both dimensions by the same factor, which keeps the aspect ratio.
            Dim scaledSize As Size = New Size(thisbitmap.Width * ScaleFactor, thisbitmap.Height * ScaleFactor)

            Using newbitmap As Bitmap = New Bitmap(scaledSize.Width, scaledSize.Height)
                Using g As Graphics = Graphics.FromImage(newbitmap)
                    ' Stretches the source to one pixel wider and taller than the canvas, so the
                    ' extra column and row fall outside it and are clipped.
                    g.DrawImage(thisbitmap, 0, 0, newbitmap.Width + 1, newbitmap.Height + 1)
                    ' Called while newbitmap is still alive, since IconFromBitmap reads the
                    ' pixels; the icon it returns is independent of the bitmap, which is disposed
                    ' right after.
                    TargetIcon = IconFromBitmap(newbitmap)


                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The HICON made from the bitmap is copied into an icon that owns its own handle, and the
    ''' original HICON is then destroyed.
    ''' </summary>
    Public Function IconFromBitmap(ByVal bmp As Bitmap) As Icon
        ' Icon.FromHandle does not take ownership of this handle, which is why a clone is kept and
        ' the raw handle is destroyed at the end.
        Dim hIcon As IntPtr = bmp.GetHicon()
        Using tempIcon As Icon = Icon.FromHandle(hIcon)
            IconFromBitmap = CType(tempIcon.Clone(), Icon)
        End Using
        DestroyIcon(hIcon)
    End Function


    ''' <summary>
    ''' Runs exactly one command per process launch; commands that show a form block in
    ''' Application.Run until that form closes.
    ''' </summary>
    Public Sub Main()

        ' Logged before any argument checks, so every launch leaves a trace, even one with an
        ' empty command line.
        Log.Debug("Spawned TaltetraUtils")

        Try

            'is there stuff on the commandLine?
            If Command.Length = 0 Then Return

            ' The whole command line is a single Base64 string; decoding happens inside the outer
            ' Try, so a malformed value is logged rather than thrown.
            Dim thisCommand As String = modBase64.ConvertStringFromBase64String(Command())
            If thisCommand.Length > 0 Then

                ' Fields are separated by Chr(2); field 0 is the command and the later indices are
                ' positional arguments, which each branch reads by fixed index.
                Dim CommandLine As String() = thisCommand.Split(Chr(2))

                'split the command line onto the commands and then the parameters
                Dim ParamStartPos As Integer = thisCommand.IndexOf(Chr(2))

                ' Everything after the first Chr(2), split again; for "LOCK"&Chr(2)&"a"&Chr(2)&"b"
                ' this gives {"a","b"}. With no Chr(2), IndexOf returns -1, so the whole decoded
                ' string becomes the single element.
                Dim MoreParams As String() = thisCommand.Substring(ParamStartPos + 1, thisCommand.Length - ParamStartPos - 1).Split(Chr(2))

                ' An optional "langId"&Chr(3)&"COMMAND" prefix loads the language first and then
                ' strips the prefix from field 0; MoreParams was built from the raw text, so it is
                ' unaffected.
                If CommandLine(0).Contains(Chr(3)) Then

                    LanguageResources = New LanguageResources.clsLanguageResources(CommandLine(0).Split(Chr(3))(0))
                    CommandLine(0) = CommandLine(0).Split(Chr(3))(1)
                End If


                Log.Debug("Launched with command: " & CommandLine(0))

                ' Matching is exact and case-sensitive; an unknown command falls through, and Main
                ' returns without doing anything.
                Select Case CommandLine(0)

                    Case "BEGINBROADCAST"
                        amInBroadcast = True
                        If thisParent Is Nothing Then
                            thisParent = New frmUtilsParent
                        End If
                        ' The extra parameters are joined again, this time with Chr(1), because
                        ' DoAction takes them as a single string.
                        thisParent.DoAction(CommandLine(0), Join(MoreParams, Chr(1)))

                        ' Blocks on the message loop until the parent form closes.
                        Application.Run(thisParent)


                    Case "SHOWAUP"

                        ' Unlike BEGINBROADCAST, the action and the message loop run only when no
                        ' parent form exists yet.
                        If thisParent Is Nothing Then
                            thisParent = New frmUtilsParent
                            thisParent.DoAction(CommandLine(0), Join(MoreParams, Chr(1)))

                            Application.Run(thisParent)
                        End If

                    Case "LOCK"
                        If thisParent Is Nothing Then
                            thisParent = New frmUtilsParent
                            ' The flag is set before DoAction, so the action already sees the
                            ' locked state.
                            iAmLocked = True
                            thisParent.DoAction(CommandLine(0), Join(MoreParams, Chr(1)))

                            Application.Run(thisParent)
                        End If


                    Case "FOLDERSTOWATCH"
                        Try
                            ' The handler sends its own pipe message; any error is ignored and
                            ' Main ends.
                            FoldersToWatchHandler.TellTaltetraWhichFoldersToWatchDeletedFilesFor()
                        Catch ex As Exception

                        End Try

                    Case "BROWSEFORPRINTER"

                        Try
                            ' A missing second field throws IndexOutOfRange, which is caught, so
                            ' the dialog still opens using whatever language was loaded earlier.
                            Dim myLangId As String = CommandLine(1)
                            LanguageResources = New LanguageResources.clsLanguageResources(myLangId)
                        Catch ex As Exception

                        End Try

                        BrowseForPrinter(CommandLine)
                    Case "AWAITNAMEDPIPECOMMAND"
                        ' The third field is optional here, and messageId keeps its previous value
                        ' when the field is absent.
                        If CommandLine.Count > 2 Then
                            messageId = CommandLine(2)
                        End If
                        If thisParent Is Nothing Then
                            thisParent = New frmUtilsParent
                        End If

                        ' Only starts the message loop; DoAction is not called for this command.
                        Application.Run(thisParent)

                    Case "RUNAPP"

                        ' Passes the full parsed array, including the command name at index 0, to
                        ' the static runner.
                        clsFileRunner.RunApp(CommandLine)

                    Case "COLLECTFILE_CONSOLE"

                        Try
                            Dim myLangId As String = CommandLine(1)
                            LanguageResources = New LanguageResources.clsLanguageResources(myLangId)
                            ' Implicit string-to-Integer conversion; if it fails, the language
                            ' loaded on the line before is kept, because both share one Try.
                            NumOfClients = CommandLine(2)
                        Catch ex As Exception

                        End Try
                        Try
                            ' The field is a packed ARGB integer, so "-16777216" gives opaque
                            ' black; a missing or non-numeric value falls through to the default
                            ' tint.
                            ColorTintOfUI = Color.FromArgb(CommandLine(3))
                        Catch ex As Exception
                            'invalid color info
                            ColorTintOfUI = Color.FromArgb(10, 74, 255)
                        End Try

                        ' Runs the default form instance, which reads the module fields set just
                        ' above.
                        Application.Run(frmCollectFile)

                    Case "COLLECTFILE_WORKSTATION"

                        Try
                            Dim myLangId As String = CommandLine(1)
                            LanguageResources = New LanguageResources.clsLanguageResources(myLangId)
                        Catch ex As Exception

                        End Try

                        Dim myFileRunner As New clsFileRunner

                        ' Same full-array convention as RUNAPP, but called on an instance rather
                        ' than statically.
                        myFileRunner.SendFileToConsole(CommandLine)


                    Case "SENDFILE_CONSOLE"
                        Try

                            Dim myLangId As String = CommandLine(1)
                            LanguageResources = New LanguageResources.clsLanguageResources(myLangId)
                        Catch ex As Exception

                        End Try


                        Try
                            'This allows OSX to be forced if needed when sending files to workstations.
                            MACInstallMode = IIf(CommandLine(2) = "1", True, False)
                        Catch ex As Exception
                        End Try


                        Try
                            ColorTintOfUI = Color.FromArgb(CommandLine(3))
                        Catch ex As Exception
                            'invalid color info
                            ColorTintOfUI = Color.FromArgb(10, 74, 255)
                        End Try

                        ' The run-as flag is read only when there are exactly five fields; the
                        ' text is converted implicitly to Boolean, so values such as "True",
                        ' "False" or numbers are accepted.
                        If CommandLine.Length = 5 Then
                            allowedToRunAs = CommandLine(4)
                        End If
                        Application.Run(FRMSendFile)


                    Case "SENDFILE_WORKSTATION"

                        Dim myFileRunner As New clsFileRunner

                        ' Unlike COLLECTFILE_WORKSTATION, no language is loaded before this runner
                        ' is called.
                        myFileRunner.CollectFileFromConsoleWithDelimitedString(CommandLine)


                    Case "OPENFILEORSAVEFILEDIALOG"

                        Try
                            Dim myLangId As String = CommandLine(1)
                            LanguageResources = New LanguageResources.clsLanguageResources(myLangId)
                        Catch ex As Exception

                        End Try

                        'display a file or save file dialog
                        BrowseForFile(CommandLine)

                    Case "REFRESHBROWSERS"
                        ' Needs no arguments beyond the command itself.
                        RefreshBrowsers()

                    Case "BROWSE_AD_GROUPS"
                        Try
                            Dim myLangId As String = CommandLine(1)
                            LanguageResources = New LanguageResources.clsLanguageResources(myLangId)
                        Catch ex As Exception

                        End Try
                        BrowseAdGroups(CommandLine)

                    Case "GET_MY_ADGROUPS"

                        ' Starts empty, so a lookup failure still sends a reply with an empty
                        ' payload.
                        Dim result As String = String.Empty

                        Try
                            ' Empty prefixes return bare group names, which are joined with
                            ' commas.
                            result = Join(clsGetGroups.GetMyGroups("", "", "").ToArray(), ",")
                        Catch ex As Exception

                        End Try

                        ' In this reply the request id comes from field 1, while the other pipe
                        ' replies take it from field 2.
                        Dim sendToPipe As String = "GET_MY_ADGROUPS" & Chr(1) & CommandLine(1) & Chr(2) & result

                        ' The pipe name suffix is the session id of this process, whereas the
                        ' other replies use GetSessionIdOfApplication.
                        myNamedPipe.SendMessageToPipeServer("IMPERONPC" & Process.GetCurrentProcess.SessionId, sendToPipe, True)

                    Case "TEST_GET_AD_GROUPS"
                        Try
                            Dim myWatch As New Stopwatch
                            myWatch.Start()

                            ' The prefixes label each entry by its source, which makes the output
                            ' easier to read in this diagnostic.
                            Dim groups As List(Of String) = clsGetGroups.GetMyGroups("Computer:", "User:", "Local:")

                            myWatch.Stop()
                            ' Shows the timing, the session id and one group per line in a message
                            ' box, then writes the same text to the console.
                            MsgBox("Get AD Groups took " & myWatch.ElapsedMilliseconds & "ms" & vbCrLf & "Running in session: " & Process.GetCurrentProcess.SessionId & vbCrLf & Join(groups.ToArray(), vbCrLf))
                            Console.WriteLine("Get AD Groups took " & myWatch.ElapsedMilliseconds & "ms" & vbCrLf & "Running in session: " & Process.GetCurrentProcess.SessionId & vbCrLf & Join(groups.ToArray(), vbCrLf))
                        Catch ex As Exception

                        End Try
                    Case "SCREENSHOT_URL"
                        ScreenshotUrl(CommandLine)
                End Select
            End If
        Catch ex As Exception
            ' Logging sits in its own Try so that a logging failure cannot escape Main.
            Try
                Log.Error("Exception in Main DorbeRo: " & ex.ToString())
            Catch e As Exception
            End Try
        End Try


    End Sub

    ''' <summary>
    ''' Expects the URL in field 1 and the request id in field 2; the reply carries the timed-out
    ''' flag as "True" or "False" and then the Base64 image, with Chr(2) between them.
    ''' </summary>
    Private Sub ScreenshotUrl(p_Args As String())
        Dim hasTimedOut As Boolean = False
        Dim sitestr = p_Args(1)
        Dim screenShotString As String = LanviRo.clsUtils.ConvertImageToBase64Str(DorbeRo.Common.Controls.WebBrowserControl.GenerateScreenshot(sitestr, hasTimedOut))
        Dim str As String = "SCREENSHOT_URL" & Chr(1) & p_Args(2) & Chr(2) & hasTimedOut.ToString & Chr(2) & screenShotString
        Dim sessionId As Integer = TaltetraCommon.clsCreateProcess.GetSessionIdOfApplication
        myNamedPipe.SendMessageToPipeServer("IMPERONPC" & sessionId, str, True)
    End Sub

    ''' <summary>
    ''' Errors are not logged through log4net; they are passed to LogToFile with a fixed path.
    ''' </summary>
    Public Sub RefreshBrowsers()
        Try
            DorbeRo.clsRefreshBrowsers.RefreshIE()


        Catch ex As Exception
            clsUtils.LogToFile(ex.ToString, "c:\DorbeRoError.txt")
        End Try
    End Sub
    ''' <summary>
    ''' Field 3 holds the XML-serialised dialog parameters and field 2 the request id for the reply.
    ''' </summary>
    Public Sub BrowseAdGroups(p_Args As String())

        Dim browserParams As New TaltetraCommon.clsAdBrowserParams
        ' The instance created on the line above is replaced by the deserialised object; an
        ' exception here is not caught in this method and reaches Main's handler.
        browserParams = DirectCast(TaltetraCommon.clsXMLSerialise.DeSerialise(p_Args(3), GetType(TaltetraCommon.clsAdBrowserParams)), TaltetraCommon.clsAdBrowserParams)

        'pop up the dialog, wait for the user to do his thing, then return it.
        Dim dlgIt As New frmBrowseADGroups
        Dim result As New String("")

        dlgIt.Text = browserParams.m_TitleText
        dlgIt.TitleInformationText = browserParams.m_TitleInformationText
        dlgIt.MultiSelect = browserParams.m_Multiselect
        dlgIt.OnlyShowGroups = browserParams.m_OnlyShowGroups
        dlgIt.Domain = browserParams.m_Domain
        dlgIt.ADComputer = browserParams.m_ADComputer
        dlgIt.AdvancedSettings = browserParams.AdvancedSettings
        ' The three status texts are taken from the caller's parameters instead of from
        ' LanguageResources.
        dlgIt.AdBrowser1.LanguageText.NoADSettingsFound = browserParams.m_NoADSettingsFound
        dlgIt.AdBrowser1.LanguageText.PleaseWait = browserParams.m_PleaseWait
        dlgIt.AdBrowser1.LanguageText.CouldNotConnect = browserParams.m_CannotConnect

        ' OK with at least one entry yields the serialised list, OK with nothing selected yields
        ' an empty payload, and any other result yields "CANCEL".
        If dlgIt.ShowDialog = DialogResult.OK Then
            Dim selected As List(Of TaltetraCommon.clsAdEntry) = dlgIt.GetSelectedEntries
            If selected IsNot Nothing AndAlso selected.Count > 0 Then
                result = TaltetraCommon.clsXMLSerialise.Serialise(selected, Nothing)
            End If
        Else
            result = "CANCEL"
        End If

        Try
            Dim sendToPipe As String = "BROWSE_AD_GROUPS" & Chr(1) & p_Args(2) & Chr(2) & result
            myNamedPipe.SendMessageToPipeServer("IMPERONPC" & TaltetraCommon.clsCreateProcess.GetSessionIdOfApplication, sendToPipe, True)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Field 2 is the request id; the payload is either the serialised PrinterSettings,
    ''' "CANCELLED", or empty if the dialog threw.
    ''' </summary>
    Public Sub BrowseForPrinter(p_Args As String())

        Try
            Dim result As String = ""
            Try
                Dim dlgIt As New PrintDialog
                dlgIt.UseEXDialog = False
                dlgIt.AllowSomePages = False
                dlgIt.AllowCurrentPage = False
                dlgIt.AllowSelection = False
                dlgIt.AllowPrintToFile = True
                If dlgIt.ShowDialog = DialogResult.OK Then
                    ' Set before serialising, so the value the receiver gets always carries this
                    ' fixed print-file name.
                    dlgIt.PrinterSettings.PrintFileName = "FILE"


                    result = TaltetraCommon.clsXMLSerialise.Serialise(dlgIt.PrinterSettings, Nothing)
                Else
                    ' Differs from the "CANCEL" token used by BrowseAdGroups, so receivers must
                    ' check for each token separately.
                    result = "CANCELLED"
                End If
                dlgIt.Dispose()
                dlgIt = Nothing
            Catch ex As Exception

            End Try

            ' Built outside the inner Try, so a reply is sent even when the dialog failed, as long
            ' as field 2 exists.
            Dim sendToPipe As String = "BROWSEFORPRINTER" & Chr(1) & p_Args(2) & Chr(2) & result

            myNamedPipe.SendMessageToPipeServer("IMPERONPC" & TaltetraCommon.clsCreateProcess.GetSessionIdOfApplication, sendToPipe, True)
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Field 3 selects the mode, field 4 is the file filter and field 2 the request id; an unknown
    ''' mode sends an empty payload.
    ''' </summary>
    Public Sub BrowseForFile(p_Args As String())

        Dim result As String = ""

        Select Case p_Args(3)

            Case "OPENFILE"

                Try

                    Dim myOpenFileDialog As New OpenFileDialog

                    myOpenFileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                    myOpenFileDialog.CheckFileExists = True
                    myOpenFileDialog.Title = "Taltetra - " & LanguageResources.GetPhrase("Please choose the file you would like to open", Nothing)
                    myOpenFileDialog.Multiselect = False
                    myOpenFileDialog.CheckPathExists = True
                    myOpenFileDialog.Filter = p_Args(4)

                    Try
                        ' The optional sixth field replaces the Documents start folder; when the
                        ' field is missing, the exception is swallowed and the default stays.
                        If Not String.IsNullOrEmpty(p_Args(5)) Then
                            myOpenFileDialog.InitialDirectory = p_Args(5)
                        End If

                    Catch ex As Exception

                    End Try

                    myOpenFileDialog.ShowDialog()
                    ' FileName stays empty when the user cancels, so cancel and failure both reply
                    ' with an empty path.
                    result = myOpenFileDialog.FileName
                    myOpenFileDialog.Dispose()
                    myOpenFileDialog = Nothing
                Catch ex As Exception

                End Try




            Case "SAVEFILE"

                Try

                    Dim mySaveFileDialog As New SaveFileDialog

                    mySaveFileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                    mySaveFileDialog.Title = "Taltetra - " & LanguageResources.GetPhrase("Please choose the file you would like to save to", Nothing)
                    mySaveFileDialog.CheckPathExists = True
                    mySaveFileDialog.Filter = p_Args(4)

                    ' The dialog result is ignored, so the reply is simply whatever FileName holds
                    ' afterwards.
                    mySaveFileDialog.ShowDialog()
                    result = mySaveFileDialog.FileName
                    mySaveFileDialog.Dispose()
                Catch ex As Exception

                End Try

            Case "CHOOSEFOLDER"

                Try

                    Dim myOpenFolderDialog As New FolderBrowserDialog

                    myOpenFolderDialog.SelectedPath = Environment.GetFolderPath(Environment.SpecialFolder.MyComputer)
                    myOpenFolderDialog.Description = LanguageResources.GetPhrase("Please choose a folder to save to", Nothing)
                    myOpenFolderDialog.ShowNewFolderButton = True

                    myOpenFolderDialog.ShowDialog()
                    result = myOpenFolderDialog.SelectedPath
                    myOpenFolderDialog.Dispose()
                Catch ex As Exception

                End Try

            ' Same as OPENFILE, but with a different title and no override for the start folder.
            Case "SELECTEXE"

                Try

                    Dim myOpenFileDialog As New OpenFileDialog

                    myOpenFileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                    myOpenFileDialog.CheckFileExists = True
                    myOpenFileDialog.Title = "Taltetra - " & LanguageResources.GetPhrase("Please select an executable", Nothing)
                    myOpenFileDialog.Multiselect = False
                    myOpenFileDialog.CheckPathExists = True
                    myOpenFileDialog.Filter = p_Args(4)

                    myOpenFileDialog.ShowDialog()
                    result = myOpenFileDialog.FileName
                    myOpenFileDialog.Dispose()
                Catch ex As Exception

                End Try

        End Select

        Try

            ' Every mode replies with the same OPENFILEORSAVEFILEDIALOG command name.
            Dim sendToPipe As String = "OPENFILEORSAVEFILEDIALOG" & Chr(1) & p_Args(2) & Chr(2) & result

            myNamedPipe.SendMessageToPipeServer("IMPERONPC" & TaltetraCommon.clsCreateProcess.GetSessionIdOfApplication, sendToPipe, True)


        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Only appends to a file that already exists, so a log file that was deleted is not created
    ''' again.
    ''' </summary>
    Public Sub logIfExists(str As String, path As String)
        'If the file has been deleted dont bother trying.
        If File.Exists(path) Then
            clsUtils.LogToFile(str, path)
        End If

    End Sub

    ''' <summary>
    ''' Returns the first port at or above pStartPort that no active TCP or UDP listener uses; with
    ''' listeners on 30020 and 30021, the default start returns 30022.
    ''' </summary>
    Public Function GetSparePort(Optional pStartPort As Integer = 30020) As Integer
        Try
            ' One-element placeholders; if the query fails, the element is Nothing, reading its
            ' Port throws, and the outer Catch returns pStartPort.
            Dim myarrTcpListeners(0) As Net.IPEndPoint
            Dim myarrUdpListeners(0) As Net.IPEndPoint
            Try
                Dim myIPGP As Net.NetworkInformation.IPGlobalProperties = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties
                myarrTcpListeners = myIPGP.GetActiveTcpListeners
                myarrUdpListeners = myIPGP.GetActiveUdpListeners
            Catch ex As Exception

            End Try


            Dim nextSpare As Integer = pStartPort
            Dim inUseAlready As New List(Of Integer)
            Dim portFound As Boolean = False

            For Each thisTCP As Net.IPEndPoint In myarrTcpListeners
                inUseAlready.Add(thisTCP.Port)
            Next
            For Each thisUDP As Net.IPEndPoint In myarrUdpListeners
                inUseAlready.Add(thisUDP.Port)
            Next

            ' A linear scan over the collected ports; the loop also stops once the candidate
            ' reaches 65535, and that number is returned.
            Do
                portFound = True
                For Each alreadyInUse As Integer In inUseAlready
                    If alreadyInUse = nextSpare Then
                        portFound = False
                        Exit For
                    End If
                Next
                If Not portFound Then nextSpare += 1

            Loop Until nextSpare >= 65535 Or portFound

            ' Both arrays are reset to one-element arrays before the result is returned.
            ReDim myarrTcpListeners(0)
            ReDim myarrUdpListeners(0)

            Return nextSpare

        Catch ex As Exception
            Return pStartPort
        End Try
    End Function

    ''' <summary>
    ''' Starts the listening side of the pipe for this session, named with a fixed prefix plus the
    ''' session id, which is a different name from the one replies are sent to.
    ''' </summary>
    Public Sub StartNamedPipe()
        Log.Info("Starting named pipe in ModMain")
        Try


            ' Waits one second before asking for the session id and starting the pipe.
            Threading.Thread.Sleep(1000)
            Dim sessionId As Integer = TaltetraCommon.clsCreateProcess.GetSessionIdOfApplication


            ' Recreates the pipe object only if it was cleared; the object created at startup is
            ' reused otherwise.
            If myNamedPipe Is Nothing Then
                myNamedPipe = New clsNamedPipes(Nothing, 2)
            End If
            myNamedPipe.StartPipe("TaltetraNPU" & sessionId.ToString)


        Catch ex As Exception

        End Try

    End Sub

    Public Class FoldersToWatchHandler

        ''' <summary>
        ''' Named after the nested class, so its log lines can be told apart from those of the
        ''' module.
        ''' </summary>
        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

        '-This function will examine the User's profile to determine which folders should be watched by
        'Taltetra Utils for Deleted Files-
        Public Shared Sub TellTaltetraWhichFoldersToWatchDeletedFilesFor()

            Try

                '-The idea here is to examine the current active user and tell Taltetra Utils
                'which folders to actually watch-

                Dim strPersonalFolder As String = ""

                '-Pre-Set strPersonalFolder to the current user's "personal" documents folder-
                strPersonalFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                Log.InfoFormat("User's personal folder to monitor: '{0}'", strPersonalFolder)

                ' The value is already logged above; the guard only makes sure the message below
                ' never concatenates Nothing.
                If strPersonalFolder Is Nothing Then strPersonalFolder = ""

                '-Once we have gotten this so far, send it to taltetra utils'
                modMain.myNamedPipe.SendMessageToPipeServer("IMPERONPC" & TaltetraCommon.clsCreateProcess.GetSessionIdOfApplication, _
                                                            "FOLDERSTOWATCH" & Chr(2) & strPersonalFolder, _
                                                            True)

            Catch ex As Exception

            End Try

        End Sub


    End Class

End Module
