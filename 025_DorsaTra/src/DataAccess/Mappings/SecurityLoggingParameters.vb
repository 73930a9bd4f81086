Imports DorsaTra.DataAccess.DTO

Namespace DataAccess.Mappings
Module SecurityLoggingParameters

    ''' <summary>
    ''' Each log field is placed under a fixed key, and some keys differ from the property names:
    ''' Username goes under "User" and ExtraData under "ExtraInfo".
    ''' </summary>
    Public Function GetParametersForLogType(ByVal internal As SecurityLog) As Dictionary(Of String, Object)

        ' Add common fields 

        Return New Dictionary(Of String, Object) From {
            {"Hostname", internal.Hostname},
            {"User", internal.Username},
            {"DateOfRecord", internal.DateOfRecord},
            {"Action", internal.Action},
            {"ExtraInfo", internal.ExtraData}
        }

    End Function

    ''' <summary>
    ''' Returns one constant table name that does not depend on any log instance, unlike
    ''' GetParametersForLogType.
    ''' </summary>
    Public Function GetTableNameForSecurityLog() As String

        Return "SecurityLogs"

    End Function

End Module
End Namespace
