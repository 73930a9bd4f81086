' Holds one application row: the four shared QueryBase fields at positions 0 to 3, then a path at
' position 4.
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class ApplicationResult
    Inherits QueryBase

    <Order(4)>
    Public Property Path() As String
End Class
End Namespace
