' Pairs a total (position 0) with a severity level from the SeverityLevel enum (position 1).
Imports DorsaTra.DataAccess.DTO.QueryMapper
Imports Definitions

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopViolationsSeverity

    <Order(0)>
    Public Property Total() As Integer

    <Order(1)>
    Public Property Severity() As SeverityLevel
End Class
End Namespace
