Imports System.Security.Principal
Imports System.Xml.Serialization
Imports TaltetraCommon
Imports ApplicationDataDLL
Imports Windows.Management.Deployment
Imports Windows.UI.StartScreen
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Windows.UI.Popups

''' <summary>
''' Class used to enforce any block-state upon running metro applications
''' </summary>
''' <remarks></remarks>
Public Class PackageBlocker


    ''' <summary>
    ''' object for storing current blocking state of metro application enforcing
    ''' </summary>
    ''' <remarks></remarks>
    Private currentBlockState As MetroBlockStatus = New MetroBlockStatus
    ''' <summary>
    ''' timer for periodic checking if blocked packages are running on this machine
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents blocktimer As Timers.Timer = Nothing


    ''' <summary>
    ''' method to check whether a package is blocked, using its friendly name
    ''' </summary>
    ''' <param name="package"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function isPackageBlocked(ByVal package As MetroPackage) As Boolean
        ' Any exception while checking is logged and counted as not blocked, so the caller's
        ' listing always completes.
        Try
            Return currentBlockState.Blocks.Contains(package.FriendlyName)
        Catch ex As Exception
            LogToFile(ex.ToString, "C:\MetroAppDebugOut.txt")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread every three seconds once started. Blocks are checked before
    ''' Detect, so a name in both lists is only terminated. If the shared dictionary changes during
    ''' the loop, enumeration throws, the catch logs it, and the rest of this pass waits for the
    ''' next tick.
    ''' </summary>
    Private Sub HandlerTimerElapseForBlockCheck() Handles blocktimer.Elapsed
        Try
            LogToFile("Handling Timer", "C:\MetroAppDebugOut.txt")
            For Each key As String In Form1.PackageDiscovery.PackagesDiscovered.Keys
                If currentBlockState.Blocks.Contains(key) Then
                    Form1.PackageDiscovery.PackagesDiscovered(key).Terminate()
                ElseIf currentBlockState.Detect.Contains(key) Then
                    Form1.PackageDiscovery.PackagesDiscovered(key).Detect()
                End If
            Next
        Catch ex As Exception
            LogToFile(ex.ToString, "C:\MetroAppDebugOut.txt")
        End Try
    End Sub


    ''' <summary>
    ''' method for updating current metro application block state based upon received update from centra taltetra.
    ''' </summary>
    ''' <param name="newState"></param>
    ''' <remarks></remarks>
    Public Sub UpdateCurrentBlockState(ByVal newState As MetroBlockStatus)
        ' The new state replaces the old one wholesale; the lists are not merged.
        currentBlockState = newState

        ' The timer starts only when at least one list is non-empty, and it is never stopped or
        ' recreated here. An update that empties both lists leaves it ticking with nothing to act
        ' on.
        If ((currentBlockState.Blocks.Count > 0) OrElse (currentBlockState.Detect.Count > 0)) Then
            If (blocktimer Is Nothing) Then
                ' The interval is in milliseconds, so 3000 is three seconds.
                blocktimer = New Timers.Timer(3000) 'timer set to check every three seconds if blocked packages are running. 
                blocktimer.Start()
            End If
        End If
    End Sub
End Class

''' <summary>
''' Discovers Packages on user session and performs functions based upon settings
''' </summary>
''' <remarks></remarks>
Public Class PackageDiscovery
    ''' <summary>
    ''' object that enables native support for metro applications under Windows 8 and 8.1
    ''' </summary>
    ''' <remarks></remarks>
    Private packageManager As PackageManager = New PackageManager
    Private packageBlocker As PackageBlocker
    ''' <summary>
    ''' Keyed by package friendly name. When two packages share a name, only the first one added is
    ''' kept.
    ''' </summary>
    Private discoveredPackages As Dictionary(Of String, MetroPackage)
    Public namedPipe As clsNamedPipes
    ''' <summary>
    ''' Liveness check: every 30 seconds the service must answer, or the process exits.
    ''' </summary>
    Private WithEvents taltetraResponseChecker As Timers.Timer
    ''' <summary>
    ''' new method for discovering packages
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        discoveredPackages = New Dictionary(Of String, MetroPackage)
        packageBlocker = New PackageBlocker
        ' The pipe is started before the response checker, because every tick of the checker sends
        ' through it.
        StartNamedPipe()
        taltetraResponseChecker = New Timers.Timer(30000)
        taltetraResponseChecker.Start()
    End Sub

    Public ReadOnly Property PackagesDiscovered() As Dictionary(Of String, MetroPackage)
        Get
            Return discoveredPackages
        End Get
    End Property


    ''' <summary>
    ''' Starts named pipe in current user session
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartNamedPipe()
        ' Exceptions are discarded, so the constructor always completes even if the pipe did not
        ' start.
        Try
            Dim sessionId As Integer = clsCreateProcess.GetSessionIdOfApplication
            ' A later call reuses the existing pipe object; only the first call creates it.
            If namedPipe Is Nothing Then
                namedPipe = New clsNamedPipes(Nothing, 2)
            End If
            ' The pipe name is the fixed prefix followed by the session ID, so each user session
            ' listens on its own pipe.
            namedPipe.StartPipe("TaltetraNPMet" & sessionId.ToString())

        Catch ex As Exception

        End Try
    End Sub

    Public Sub updateBlocks(ByVal newBlocks As MetroBlockStatus)
        packageBlocker.UpdateCurrentBlockState(newBlocks)
    End Sub

    ''' <summary>
    ''' updates packages found in this session using native methods provided by Microsoft's Windows SDK
    ''' </summary>
    ''' <remarks></remarks>
    Public Function DiscoverPackages() As Dictionary(Of String, MetroPackage)
        ' An empty user SID makes PackageManager return the packages of the current user.
        Dim packages = packageManager.FindPackagesForUser("")
        Dim updatePackages As Boolean = False
        ' An empty dictionary forces a report, so the first pass always sends if anything ends up
        ' discovered.
        If (discoveredPackages.Count = 0) Then updatePackages = True

        For Each packageDisc In packages
            Dim currentPackage As MetroPackage = New MetroPackage

            Try
                ' A lookup miss returns a placeholder whose AppUserModelId is "Nothing", and an
                ' exception is mapped to the same marker.
                currentPackage = DoesPackageExist(packageDisc.Id.FullName)

            Catch ex As Exception
                currentPackage.AppUserModelId = "Nothing"
            End Try

            ' "Nothing" here is a literal string marker, not the VB Nothing value.
            If (currentPackage.AppUserModelId = "Nothing") Then

                    Dim aumiString As String = GetAUMIForPackage(packageDisc.Id.FullName)

                    ' An empty result means neither registry location matched, so the package is
                    ' skipped this pass and retried on the next call.
                    If (aumiString <> String.Empty) Then
                        Try
                            currentPackage = New MetroPackage(packageDisc, aumiString, PackageStateInterface.GetPackageExecutionState(packageDisc.Id.FullName))
                        Catch ex As Exception
                            LogToFile("DiscoverPackages() - Error: " & ex.ToString, "C:\MetroAppDebugOut.txt")
                            ' A package whose object can't be built is skipped and retried on the
                            ' next call.
                            Continue For
                        End Try

                        ' The guard stops Add from throwing on a duplicate friendly name. A resend
                        ' is still flagged even when nothing was added.
                        If discoveredPackages.ContainsKey(currentPackage.FriendlyName) = False Then discoveredPackages.Add(currentPackage.FriendlyName, currentPackage)
                        updatePackages = True
                    End If

            Else
                    ' Known packages only get their execution state refreshed; this alone never
                    ' triggers a report.
                    currentPackage.State = PackageStateInterface.GetPackageExecutionState(packageDisc.Id.FullName)
            End If
        Next
        ' The list is sent only when something was flagged and the dictionary is non-empty.
        If ((updatePackages) AndAlso (discoveredPackages.Count > 0)) Then
            SendDiscoveredPackagesToServer()
        End If
        Return discoveredPackages
    End Function

    Private Function GeneratePackageListForTransport() As String
        Dim apps As New List(Of String)
        For Each package In discoveredPackages
            apps.Add(package.Value.FriendlyName)
        Next

        ' Only friendly names are sent, serialised as an XML list.
        Return clsXMLSerialise.Serialise(apps, Nothing)
    End Function

    Public Sub SendDiscoveredPackagesToServer()
        ' The message is the command word, a ChrW(2) separator, then the XML list.
        namedPipe.SendMessageToPipeServer("IMPERONPC", "METROAPPDISCOVERY" & ChrW(2) & GeneratePackageListForTransport(), False)
    End Sub


    ''' <summary>
    ''' Method for printing out metro application data to screen as a debugging tool.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PrintPackages()
        Form1.ListBox1.Items.Clear()

        ' Refreshing first can also send a discovery report to the service.
        DiscoverPackages()

        For Each Apps In discoveredPackages
            If packageBlocker.isPackageBlocked(Apps.Value) Then
                Form1.ListBox1.Items.Add(Apps.Value.PrintInfo() & " ---- Blocked")
            Else
                Form1.ListBox1.Items.Add(Apps.Value.PrintInfo())
            End If
        Next
    End Sub

    ''' <summary>
    ''' perform requested action on specified metro application using methods provided in Windows SDK
    ''' </summary>
    ''' <param name="appIdFullName"></param>
    ''' <param name="actionToPerform"></param>
    ''' <remarks></remarks>
    Public Sub PerformActionOnMetroApp(ByRef appIdFullName As String, ByRef actionToPerform As MetroPackage.AppAction)
        ' Unknown keys, and actions other than LAUNCH and TERMINATE, are ignored.
        If discoveredPackages.ContainsKey(appIdFullName) Then
            Dim tempAppObject As MetroPackage = discoveredPackages(appIdFullName)
            Select Case actionToPerform
                Case MetroPackage.AppAction.LAUNCH
                    tempAppObject.Launch()
                Case MetroPackage.AppAction.TERMINATE
                    tempAppObject.Terminate()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' searches discovered packages returns package specified.
    ''' </summary>
    ''' <param name="appIdFullName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DoesPackageExist(ByRef appIdFullName As String) As MetroPackage
        Try
            If discoveredPackages.ContainsKey(appIdFullName) Then
                Return discoveredPackages(appIdFullName)
            Else
                Dim dummPack As New MetroPackage
                dummPack.AppUserModelId = "Nothing"
                Return dummPack
            End If
        Catch ex As Exception
            ' ContainsKey throws only on a Nothing key; in that case the caller gets Nothing
            ' instead of the placeholder.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' method for getting application ID for specific metro application.
    ''' Working on current user environment through impersonation
    ''' Parses two different locations within the registry due to inconsistency between Windows versions
    ''' </summary>
    ''' <param name="pPackageIDFullname"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetAUMIForPackage(ByVal pPackageIDFullname As String)
        Dim AUMI As String = String.Empty
        Dim cntx As WindowsImpersonationContext

        ' Impersonation is held only while resolving the SID, so UserName and UserDomainName give
        ' the session user rather than the process account. The registry reads below run without
        ' it, under HKEY_USERS.
        cntx = Impersonation.StartImperosonation
        Dim CurrentUserSid As String = CType(New NTAccount(Environment.UserDomainName, Environment.UserName).Translate(GetType(SecurityIdentifier)), SecurityIdentifier).ToString
        Impersonation.StopImperosonation(cntx)

        LogToFile(CurrentUserSid & "\SOFTWARE\Classes\ActivatableClasses\Package\" & pPackageIDFullname & "\Server\", "C:\MetroAppDebugOut.txt")

        ' First location: the first Server subkey that has an AppUserModelId value wins.
        Using RegistryKey = Microsoft.Win32.Registry.Users.OpenSubKey(CurrentUserSid & "\SOFTWARE\Classes\ActivatableClasses\Package\" & pPackageIDFullname & "\Server\", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
            If Not RegistryKey Is Nothing Then
                For Each regsubk In RegistryKey.GetSubKeyNames()
                    Using subKey As Microsoft.Win32.RegistryKey = RegistryKey.OpenSubKey(regsubk)
                        ' Registry value names are case-insensitive, so both spellings read the
                        ' same value.
                        If (subKey.GetValue("AppUserModelId") IsNot Nothing) Then 'Old detection style - windows 8
                            AUMI = subKey.GetValue("AppUserModelID").ToString
                            Return AUMI
                        End If
                    End Using
                Next
            End If
        End Using

        ' Second location: every Classes subkey whose name contains "AppX" is scanned, and the
        ' first entry whose ApplicationName contains the full package name wins.
        Using RegistryKey = Microsoft.Win32.Registry.Users.CreateSubKey(CurrentUserSid & "\SOFTWARE\Classes\", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
            If Not RegistryKey Is Nothing Then
                For Each regsubk In RegistryKey.GetSubKeyNames()
                    If regsubk.Contains("AppX") Then
                        Using appxkey = Microsoft.Win32.Registry.Users.CreateSubKey(CurrentUserSid & "\SOFTWARE\Classes\" & regsubk, Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
                            For Each key In appxkey.GetSubKeyNames()
                                Using subkey As Microsoft.Win32.RegistryKey = appxkey.OpenSubKey(key)
                                    If (subkey.GetValue("ApplicationName") IsNot Nothing) AndAlso (subkey.GetValue("ApplicationName").ToString.Contains(pPackageIDFullname) AndAlso (subkey.GetValue("AppUserModelID") IsNot Nothing)) Then
                                        AUMI = subkey.GetValue("AppUserModelID").ToString
                                        LogToFile("GetAUMIForPackage - Windows 10 method returned: " & AUMI, "C:\MetroAppDebugOut.txt")
                                        Return AUMI
                                    End If
                                End Using
                            Next
                        End Using
                    End If
                Next
            End If
        End Using

        ' This is empty when neither location has a match.
        Return AUMI

    End Function

    Private Sub CheckForResponseFromTaltetra() Handles taltetraResponseChecker.Elapsed
        Dim sessionId As Integer = TaltetraCommon.clsCreateProcess.GetSessionIdOfApplication
        ' The server name here carries the session suffix, unlike the discovery send.
        Dim response As String = namedPipe.SendMessageToPipeServer("IMPERONPC" & sessionId, "RESPONSECHECKFORMETROINTERFACE", True)
        ' Any reply other than exactly "TRUE", including no reply, stops the pipe and exits the
        ' application.
        If response Is Nothing OrElse Not response = "TRUE" Then
            namedPipe.StopPipe()
            Application.Exit()
        End If
    End Sub

End Class
