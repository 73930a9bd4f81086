' Extends QueryBase's four fields with type, reason, severity and status at positions 4 to 7.
' Type, severity and status are stored as plain integers rather than the enums ExtendedViolation
' uses.
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class ViolationResult
    Inherits QueryBase

    <Order(4)>
    Public Property Type() As Integer
    <Order(5)>
    Public Property Reason() As String
    <Order(6)>
    Public Property Severity() As Integer
    <Order(7)>
    Public Property Status() As Integer
End Class
End Namespace
