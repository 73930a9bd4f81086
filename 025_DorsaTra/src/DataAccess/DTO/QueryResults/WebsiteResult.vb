' Holds one website row: the four shared QueryBase fields, then a URL at position 4.
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class WebsiteResult
    Inherits QueryBase

    <Order(4)>
    Public Property URL() As String

End Class
End Namespace
