' Holds one window caption row: the four shared QueryBase fields at positions 0 to 3, then the
' caption at position 4.
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class WindowCapResult
    Inherits QueryBase

    <Order(4)>
    Public Property Caption() As String

End Class
End Namespace
