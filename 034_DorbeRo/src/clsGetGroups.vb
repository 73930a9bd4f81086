Imports System.DirectoryServices
Imports System.Security.Principal

''' <summary>
''' Names of the groups that the logged-on user and this computer belong to: the directory groups
''' of the user and of the computer (memberOf in the current domain) and the local groups of the
''' user's token. Each name is given the prefix of its kind.
''' </summary>
Public Class clsGetGroups
    Private Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Public Shared Function GetMyGroups(ByVal pComputerPrefix As String, ByVal pUserPrefix As String, ByVal pLocalPrefix As String) As List(Of String)
        Dim lGroups As New List(Of String)

        lGroups.AddRange(GetDirectoryGroups("(&(objectClass=computer)(cn=" & Environment.MachineName & "))", pComputerPrefix))
        lGroups.AddRange(GetDirectoryGroups("(&(objectClass=user)(sAMAccountName=" & Environment.UserName & "))", pUserPrefix))

        Try
            For Each lSid As IdentityReference In WindowsIdentity.GetCurrent().Groups
                Try
                    lGroups.Add(pLocalPrefix & lSid.Translate(GetType(NTAccount)).Value)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            Log.Debug("Local groups: " & ex.Message)
        End Try

        Return lGroups
    End Function

    ''' <summary>
    ''' The common names in memberOf of the first entry that pFilter finds in the current domain
    ''' (under Mono: the directory its DefaultLdapHost / DefaultLdapPort settings name).
    ''' </summary>
    Private Shared Function GetDirectoryGroups(ByVal pFilter As String, ByVal pPrefix As String) As List(Of String)
        Dim lGroups As New List(Of String)
        Try
            Using lSearcher As New DirectorySearcher(New DirectoryEntry(), pFilter, {"memberOf"})
                Dim lResult As SearchResult = lSearcher.FindOne()
                If lResult IsNot Nothing AndAlso lResult.Properties.Contains("memberOf") Then
                    For Each lDn As String In lResult.Properties("memberOf")
                        lGroups.Add(pPrefix & lDn.Split(","c)(0).Substring(3))
                    Next
                End If
            End Using
        Catch ex As Exception
            Log.Debug("Directory groups: " & ex.Message)
        End Try
        Return lGroups
    End Function
End Class
