' Pairs a total (position 0) with the user name it belongs to (position 1).
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopViolations

    <Order(0)>
    Public Property Total() As Integer

    <Order(1)>
    Public Property User() As String
End Class
End Namespace
