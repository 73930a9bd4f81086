Imports System.Security.Principal

''' <summary>
''' Runs a piece of work as the user of this session. The program is started in the user's session as that user
''' (TaltetraCommon.clsCreateProcess.LaunchApplicationOnSessionAsLoggedInUser), so that user is its own identity.
''' </summary>
Public Class Impersonation

    Public Shared Function StartImperosonation() As WindowsImpersonationContext
        Return WindowsIdentity.GetCurrent().Impersonate()
    End Function

    Public Shared Sub StopImperosonation(ByVal pContext As WindowsImpersonationContext)
        If pContext IsNot Nothing Then pContext.Undo()
    End Sub

End Class
