' Pairs a group number (position 0) with a record date (position 1). No equality override is
' defined, so Equals compares instances by reference.
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class DistinctGroupDate
    <Order(0)>
    Public Property GroupID() As Integer
    <Order(1)>
    Public Property DateOfRecord() As Date
End Class
End Namespace
