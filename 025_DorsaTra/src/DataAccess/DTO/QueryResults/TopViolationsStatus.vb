' Pairs a total (position 0) with a violation status typed as the LogViewerViolationStatus enum
' (position 1).
Imports DorsaTra.DataAccess.DTO.QueryMapper
Imports Definitions

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopViolationsStatus

    <Order(0)>
    Public Property Total() As Integer

    <Order(1)>
    Public Property Status() As LogViewerViolationStatus
End Class
End Namespace
