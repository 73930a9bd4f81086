' Pairs a capture count (position 0) with the computer name it belongs to (position 1).
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopViolationsComputers

    <Order(0)>
    Public Property Captures() As Integer

    <Order(1)>
    Public Property Computer() As String
End Class
End Namespace
