''' <summary>
''' A Store (metro) app of this user's session as discovered, keyed by its package full name (FriendlyName, the name
''' the block lists and the actions use), with the AppUserModelId it is activated by and its last known state.
''' </summary>
Public Class MetroPackage

    Public Enum AppAction
        LAUNCH
        TERMINATE
        REGISTER
        UNREGISTER
    End Enum

    ''' <summary>The values of Windows' PACKAGE_EXECUTION_STATE, which IPackageDebugSettings returns.</summary>
    Public Enum AppState
        UNKNOWN = 0
        RUNNING = 1
        SUSPENDING = 2
        SUSPENDED = 3
        TERMINATED = 4
    End Enum

    Public Property FriendlyName As String
    Public Property AppUserModelId As String
    Public Property State As AppState

    Public Sub New()
    End Sub

    Public Sub New(ByVal pPackage As Windows.ApplicationModel.Package, ByVal pAppUserModelId As String, ByVal pState As AppState)
        FriendlyName = pPackage.Id.FullName
        AppUserModelId = pAppUserModelId
        State = pState
    End Sub

    Public Function PrintInfo() As String
        Return FriendlyName & " " & AppUserModelId & " " & State.ToString()
    End Function

    Public Sub Launch()
        PackageLaunchInterface.ActivateApplication(AppUserModelId)
    End Sub

    Public Sub Terminate()
        PackageStateInterface.TerminateProcess(FriendlyName)
        State = PackageStateInterface.GetPackageExecutionState(FriendlyName)
    End Sub

    ''' <summary>Refreshes the state of an app that is only watched, and logs it when it runs.</summary>
    Public Sub Detect()
        State = PackageStateInterface.GetPackageExecutionState(FriendlyName)
        If State = AppState.RUNNING Then LogToFile("Detected running: " & FriendlyName, "C:\MetroAppDebugOut.txt")
    End Sub

End Class
