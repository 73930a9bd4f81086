' Holds one row of the four shared QueryBase fields at positions 0 to 3, followed by a path at
' position 4.
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class DeleteFileResult
    Inherits QueryBase

    <Order(4)>
    Public Property Path() As String
End Class
End Namespace
