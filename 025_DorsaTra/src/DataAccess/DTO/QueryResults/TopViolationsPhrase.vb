' Pairs a capture count (position 0) with the reason text it belongs to (position 1).
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopViolationsPhrase

    <Order(0)>
    Public Property Captures() As Integer

    <Order(1)>
    Public Property Reason() As String
End Class
End Namespace
