' Pairs an access count (position 0) with the window caption it belongs to (position 1).
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopWindowCaptions
    <Order(0)>
    Public Property Accessed() As Integer
    <Order(1)>
    Public Property Caption() As String
End Class
End Namespace
