' Pairs a count (position 0) with the application path it belongs to (position 1).
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopApplications

    <Order(0)>
    Public Property Opened() As Integer
    <Order(1)>
    Public Property Path() As String
End Class
End Namespace
