' Pairs a visit count (position 0) with the URL it belongs to (position 1).
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopWebsites

    <Order(0)>
    Public Property Visited() As Integer
    <Order(1)>
    Public Property URL() As String
End Class
End Namespace
