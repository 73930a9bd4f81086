' Pairs a logon count (position 0) with the computer name it belongs to (position 1).
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopLoggedOnComputers
    <Order(0)>
    Public Property Logons() As Integer

    <Order(1)>
    Public Property ComputerName() As String
End Class
End Namespace
