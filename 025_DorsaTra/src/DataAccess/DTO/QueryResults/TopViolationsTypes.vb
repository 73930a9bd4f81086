' Pairs a total (position 0) with a capture kind from the CaptureType enum (position 1).
Imports DorsaTra.DataAccess.DTO.QueryMapper
Imports Definitions

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopViolationsTypes

    <Order(0)>
    Public Property Total() As Integer

    <Order(1)>
    Public Property [Type]() As CaptureType
End Class
End Namespace
