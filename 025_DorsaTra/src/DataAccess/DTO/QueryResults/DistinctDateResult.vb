' Wraps a log date string so that rows can be deduplicated. Equals and GetHashCode both use
' DateOfLog only, so two instances with the same date text collapse into one in hashed
' collections.
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class DistinctDateResult
    Implements IEquatable(Of DistinctDateResult)

    <Order(0)>
    Public Property DateOfLog() As String

    Public Overloads Function Equals(other As DistinctDateResult) As Boolean Implements IEquatable(Of DistinctDateResult).Equals
        Return DateOfLog = other.DateOfLog
    End Function

    Public Overloads Overrides Function Equals(obj As Object) As Boolean
        Return TypeOf obj Is DistinctDateResult AndAlso Equals(DirectCast(obj, DistinctDateResult))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' DateOfLog must be non-Nothing before hashing, because GetHashCode is called on it
        ' directly.
        Return DateOfLog.GetHashCode()
    End Function
End Class
End Namespace
