' Extends QueryBase's fields (0 to 3) with document, printer, copies and pages at positions 5 to
' 8. No property here takes position 4.
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class PrintedDocumentResult
    Inherits QueryBase

    <Order(5)>
    Public Property Document() As String
    <Order(6)>
    Public Property Printer() As String
    <Order(7)>
    Public Property Copies() As Integer
    <Order(8)>
    Public Property Pages() As Integer
End Class
End Namespace
