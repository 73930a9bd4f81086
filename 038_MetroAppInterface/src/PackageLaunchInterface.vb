Imports System.Runtime.InteropServices
Imports System.Security.Principal

Partial Public Class PackageLaunchInterface

    ''' <summary>
    ''' enum for options for launching metro applications
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ACTIVATEOPTIONS
        'No flags set. The app is activated normally and `arguments` is read.
        AO_NONE = &H0
        'The app is being activated in the debug "design mode" (for DCOM server) 
        '(see remarks). The `arguments` argument is ignored and read through the 
        'design-mode mechanism instead.
        AO_DESIGNMODE = &H1
        'Do not show an error dialog if the app fails to activate.
        AO_NOERRORUI = &H2
        'Do not steal the foreground from the current foreground app. Instead, 
        'the app is activated in the background.
        AO_NOSPLACESCREEN = &H4 'Windows 8.1 and later.
    End Enum

    ''' <summary>
    ''' imported com interface for activating applications.
    ''' <remarks></remarks>
    ''' </summary>
    <ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("2e941141-7f97-4756-ba1d-9decde894a3d")>
    Public Interface IApplicationActivationManager
        'This method is used to activate applications from the desktop.
        'This method can't check whether the calling process is the foreground 
        'process, and therefore the launched app always opens in the 
        'background on Windows 8. In Windows 8.1, this method launches the app 
        'in the foreground.
        'Params:
        'appUserModelId
        '   - 'The Application User Model ID.
        'arguments (NULL accepted) 
        '   - Arguments intended for the launched process. Can be 
        'parsed using CommandLineToArgvW. This parameter 
        'overrides any value present in the command line associated
        'with the Start menu link (.lnk file).
        'options 
        '   - AO_NONE, AO_DESIGNMODE, AO_NOERRORUI, or AO_NOSPLACESCREEN
        'parameter to specify options for activation.
        'processId (out) 
        '   - Pointer to the variable that receives the process ID.
        Function ActivateApplication(<MarshalAs(UnmanagedType.LPWStr)> ByVal appUserModelId As String,
        <MarshalAs(UnmanagedType.LPWStr)> ByVal arguments As String,
        ByVal options As ACTIVATEOPTIONS,
        ByRef processId As Integer) _
        As Integer
    End Interface

    ''' <summary>
    ''' Activates the specified metro application in the current user's session
    ''' </summary>
    ''' <param name="appUserModelId"></param>
    ''' <remarks></remarks>
    Public Shared Sub ActivateApplication(ByVal appUserModelId As String)
        Dim cntx As WindowsImpersonationContext
        ' Activation runs under the session user's token so the app opens for that user. The
        ' Finally always reverts the token, even when activation throws.
        cntx = Impersonation.StartImperosonation
        ' The result code and the new process ID are discarded and exceptions are swallowed, so
        ' callers get no signal whether the launch succeeded.
        Try
            Dim newProcessId As Integer
            Dim appActivationManager As IApplicationActivationManager = New ApplicationActivationManager

            'Calling native iApplicationActivationManager.activateApplication() method
            appActivationManager.ActivateApplication(appUserModelId, Nothing, ACTIVATEOPTIONS.AO_NONE, newProcessId)
        Catch ex As Exception
        Finally
            Impersonation.StopImperosonation(cntx)
        End Try
    End Sub

End Class
