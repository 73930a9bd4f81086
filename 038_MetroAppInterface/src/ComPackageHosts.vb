' Stand-ins for the Windows COM classes ApplicationActivationManager and PackageDebugSettings, which start and stop
' Store apps on Windows 8 and later. Here an app is a program: the third field of its line in APPX_PACKAGES_FILE (see stubs/WinRT,
' "PackageFullName<TAB>DisplayName<TAB>Command [arguments]"); its AppUserModelId is "<PackageFamilyName>!App". The processes
' started for a package are its processes.
Imports System.IO

Friend Module PackageProcesses

    Private ReadOnly m_Processes As New Dictionary(Of String, List(Of Process))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The package line whose family name (name and publisher id) starts the AppUserModelId.</summary>
    Friend Function FindPackageLine(ByVal pAppUserModelId As String) As String()
        Dim file As String = Environment.GetEnvironmentVariable("APPX_PACKAGES_FILE")
        If String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) Then Return Nothing
        For Each line In IO.File.ReadAllLines(file)
            Dim fields() As String = line.Split(ControlChars.Tab)
            Dim parts() As String = fields(0).Trim().Split("_"c)
            If parts.Length > 4 AndAlso pAppUserModelId.StartsWith(parts(0) & "_" & parts(4) & "!", StringComparison.OrdinalIgnoreCase) Then Return fields
        Next
        Return Nothing
    End Function

    Friend Function Processes(ByVal pPackageFullName As String) As List(Of Process)
        SyncLock m_Processes
            If Not m_Processes.ContainsKey(pPackageFullName) Then m_Processes(pPackageFullName) = New List(Of Process)
            Return m_Processes(pPackageFullName)
        End SyncLock
    End Function

End Module

Public Class ApplicationActivationManager
    Implements PackageLaunchInterface.IApplicationActivationManager

    Private Const E_INVALIDARG As Integer = &H80070057

    Public Function ActivateApplication(appUserModelId As String, arguments As String, options As PackageLaunchInterface.ACTIVATEOPTIONS, ByRef processId As Integer) As Integer Implements PackageLaunchInterface.IApplicationActivationManager.ActivateApplication
        Dim fields() As String = FindPackageLine(appUserModelId)
        If fields Is Nothing OrElse fields.Length < 3 Then Return E_INVALIDARG
        Dim command() As String = fields(2).Trim().Split(New Char() {" "c}, 2)
        Dim started As Process = Process.Start(New ProcessStartInfo(command(0), If(command.Length > 1, command(1), "")) With {.UseShellExecute = False})
        Processes(fields(0).Trim()).Add(started)
        processId = started.Id
        Return 0
    End Function

End Class

Public Class PackageDebugSettings
    Implements PackageStateInterface.IPackageDebugSettings

    Private Const E_NOTIMPL As Integer = &H80004001
    ' PACKAGE_EXECUTION_STATE
    Private Const PES_RUNNING As Integer = 1
    Private Const PES_TERMINATED As Integer = 4

    Public Function TerminateAllProcesses(packageFullName As String) As Integer Implements PackageStateInterface.IPackageDebugSettings.TerminateAllProcesses
        For Each p In Processes(packageFullName)
            If Not p.HasExited Then p.Kill()
        Next
        Return 0
    End Function

    Public Function GetPackageExecutionState(packageFullName As String, ByRef state As MetroPackage.AppState) As Integer Implements PackageStateInterface.IPackageDebugSettings.GetPackageExecutionState
        state = CType(If(Processes(packageFullName).Exists(Function(p) Not p.HasExited), PES_RUNNING, PES_TERMINATED), MetroPackage.AppState)
        Return 0
    End Function

    Public Function EnableDebugging(packageFullName As String, debuggerCommandLine As String, environment As IntPtr) As Integer Implements PackageStateInterface.IPackageDebugSettings.EnableDebugging
        Return E_NOTIMPL
    End Function

    Public Function DisableDebugging(packageFullName As String) As Integer Implements PackageStateInterface.IPackageDebugSettings.DisableDebugging
        Return E_NOTIMPL
    End Function

    Public Function Suspend(packageFullName As String) As Integer Implements PackageStateInterface.IPackageDebugSettings.Suspend
        Return E_NOTIMPL
    End Function

    Public Function IResume(packageFullName As String) As Integer Implements PackageStateInterface.IPackageDebugSettings.IResume
        Return E_NOTIMPL
    End Function

    Public Function SetTargetSessionId(sessionId As Integer) As Integer Implements PackageStateInterface.IPackageDebugSettings.SetTargetSessionId
        Return E_NOTIMPL
    End Function

    Public Function EnumerageBackgroundTasks(packageFullName As String, ByRef taskCount As UInteger, ByRef Ptr As Integer, ByRef array() As String) As Integer Implements PackageStateInterface.IPackageDebugSettings.EnumerageBackgroundTasks
        Return E_NOTIMPL
    End Function

    Public Function ActivateBackgroundTask(something As IntPtr) As Integer Implements PackageStateInterface.IPackageDebugSettings.ActivateBackgroundTask
        Return E_NOTIMPL
    End Function

    Public Function StartServicing(packageFullName As String) As Integer Implements PackageStateInterface.IPackageDebugSettings.StartServicing
        Return E_NOTIMPL
    End Function

    Public Function StopServicing(packageFullName As String) As Integer Implements PackageStateInterface.IPackageDebugSettings.StopServicing
        Return E_NOTIMPL
    End Function

    Public Function StartSessionRedirection(packageFullName As String, sessionId As UInteger) As Integer Implements PackageStateInterface.IPackageDebugSettings.StartSessionRedirection
        Return E_NOTIMPL
    End Function

    Public Function StopSessionRedirection(packageFullName As String) As Integer Implements PackageStateInterface.IPackageDebugSettings.StopSessionRedirection
        Return E_NOTIMPL
    End Function

    Public Function RegisterForPackageStateChanges(packageFullName As String, PackageExecutionStateChangeNotification As IntPtr, ByRef pdwCookie As UInteger) As Integer Implements PackageStateInterface.IPackageDebugSettings.RegisterForPackageStateChanges
        Return E_NOTIMPL
    End Function

    Public Function UnregisterForPackageStateChanges(dwCookie As UInteger) As Integer Implements PackageStateInterface.IPackageDebugSettings.UnregisterForPackageStateChanges
        Return E_NOTIMPL
    End Function

End Class
