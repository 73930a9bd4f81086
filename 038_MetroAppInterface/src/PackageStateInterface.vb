' Wraps a COM package-debug-settings object so Windows app packages can be queried and controlled
' by their full package name. Each shared method creates a fresh PackageDebugSettings instance,
' casts it to the imported interface, and makes one call, so no state is kept between calls.
' GetPackageExecutionState is the call used during package discovery to refresh the state of every
' package, new or already known. Registration and unregistration are linked only by the cookie the
' caller keeps.
Imports System.Runtime.InteropServices

Partial Public Class PackageStateInterface

    ''' <summary>
    ''' Imported COM interface needed to perform operations upon metro application
    ''' </summary>
    ''' <remarks></remarks>
    <ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("F27C3930-8029-4AD1-94E3-3DBA417810C1")>
    Public Interface IPackageDebugSettings
        ''' <summary>
        ''' With InterfaceIsIUnknown, calls go through vtable slots in declaration order after the
        ''' IUnknown methods, so these members must stay in this exact order, even the ones never
        ''' called here; inserting or reordering one would send every later call to the wrong native
        ''' method.
        ''' </summary>
        Function EnableDebugging(
                                    <MarshalAs(UnmanagedType.LPWStr)> ByVal packageFullName As String,
                                    <MarshalAs(UnmanagedType.LPWStr)> ByVal debuggerCommandLine As String,
                                    ByVal environment As IntPtr) As Integer
        Function DisableDebugging(
            <MarshalAs(UnmanagedType.LPWStr)> ByVal packageFullName As String) As Integer
        Function Suspend(
            <MarshalAs(UnmanagedType.LPWStr)> ByVal packageFullName As String) As Integer
        Function IResume(
            <MarshalAs(UnmanagedType.LPWStr)> ByVal packageFullName As String) As Integer
        Function TerminateAllProcesses(
            <MarshalAs(UnmanagedType.LPWStr)> ByVal packageFullName As String) As Integer
        Function SetTargetSessionId(
            ByVal sessionId As Integer) As Integer
        Function EnumerageBackgroundTasks(
            <MarshalAs(UnmanagedType.LPWStr)> ByVal packageFullName As String,
            ByRef taskCount As UInteger,
            ByRef Ptr As Integer,
            ByRef array As String()) As Integer
        Function ActivateBackgroundTask(
            ByVal something As IntPtr) As Integer
        Function StartServicing(
            <MarshalAs(UnmanagedType.LPWStr)> ByVal packageFullName As String) As Integer
        Function StopServicing(
            <MarshalAs(UnmanagedType.LPWStr)> ByVal packageFullName As String) As Integer
        Function StartSessionRedirection(
            <MarshalAs(UnmanagedType.LPWStr)> ByVal packageFullName As String,
            ByVal sessionId As UInteger) As Integer
        Function StopSessionRedirection(
            <MarshalAs(UnmanagedType.LPWStr)> ByVal packageFullName As String) As Integer
        ''' <summary>
        ''' The state is written into the ByRef argument, not returned; the Integer result is the
        ''' call's status code.
        ''' </summary>
        Function GetPackageExecutionState(
            <MarshalAs(UnmanagedType.LPWStr)> ByVal packageFullName As String, ByRef state As MetroPackage.AppState) As Integer
        ''' <summary>
        ''' The cookie written into pdwCookie is the only handle that
        ''' UnregisterForPackageStateChanges accepts later.
        ''' </summary>
        Function RegisterForPackageStateChanges(
            <MarshalAs(UnmanagedType.LPWStr)> ByVal packageFullName As String,
            ByVal PackageExecutionStateChangeNotification As IntPtr,
            ByRef pdwCookie As UInteger) As Integer
        Function UnregisterForPackageStateChanges(
            ByVal dwCookie As UInteger) As Integer

    End Interface


    ''' <summary>
    ''' Registers for state changes for specific metro application
    ''' </summary>
    ''' <param name="packageFullName"></param>
    ''' <param name="PackageExecutionStateChangeNotification"></param>
    ''' <param name="pdwCookie"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RegisterForPackageStateChanges(ByRef packageFullName As String, ByVal PackageExecutionStateChangeNotification As MetroPackage, ByRef pdwCookie As UInteger) As Integer
        Dim packageSet As IPackageDebugSettings = New PackageDebugSettings
        ' Unmanaged memory is sized from the marshalled layout of the MetroPackage passed in, and
        ' the native side receives only this pointer.
        Dim notification As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(PackageExecutionStateChangeNotification))
        ' False is passed because the block was just allocated and holds no earlier structure
        ' whose fields would need freeing.
        Marshal.StructureToPtr(PackageExecutionStateChangeNotification, notification, False)
        ' The cookie is passed back ByRef to the caller, who must keep it to unregister.
        Return packageSet.RegisterForPackageStateChanges(packageFullName, notification, pdwCookie)
    End Function

    ''' <summary>
    ''' Unregisters metro application from state changes
    ''' </summary>
    ''' <param name="dwCookie"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UnregisterForPackageStateChanges(ByVal dwCookie As UInteger) As Integer
        ' A new settings object is enough here because only the cookie identifies the
        ' registration.
        Return CType(New PackageDebugSettings, IPackageDebugSettings).UnregisterForPackageStateChanges(dwCookie)
    End Function

    ''' <summary>
    ''' retrieves current state of metro application
    ''' </summary>
    ''' <param name="packageFullName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPackageExecutionState(ByVal packageFullName As String) As MetroPackage.AppState
        ' Starting at UNKNOWN means the caller gets UNKNOWN if the native call leaves the value
        ' untouched.
        Dim curState As MetroPackage.AppState = MetroPackage.AppState.UNKNOWN
        Dim packageSet As IPackageDebugSettings = New PackageDebugSettings
        Try
            packageSet.GetPackageExecutionState(packageFullName, curState)
        Catch ex As Exception
            ' Any exception from the COM call is turned into UNKNOWN, so discovery can go on with
            ' the remaining packages.
            Return MetroPackage.AppState.UNKNOWN
        End Try
        Return curState
    End Function

    ''' <summary>
    ''' terminates specified metro application. Needed as method provided by Microsoft corp. has an SDK bug.
    ''' </summary>
    ''' <param name="packageFullName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TerminateProcess(ByVal packageFullName As String) As Integer
        Dim packageSet As IPackageDebugSettings = New PackageDebugSettings
        ' The Integer status from TerminateAllProcesses is returned to the caller without being
        ' checked.
        Return packageSet.TerminateAllProcesses(packageFullName)

    End Function
End Class
