' Wraps a computer name so that result rows can be deduplicated. Equality and the hash code both
' depend on Computername alone, so two instances with the same name count as one in hashed
' collections or Distinct. Computer is a read-only alias at position 0 that returns Computername.
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class DistinctComputer
    Implements IEquatable(Of DistinctComputer)


    <Order(0)>
    Public ReadOnly Property Computer() As String
        Get
            Return Computername
        End Get
    End Property

    <Order(1)>
    Public Property Computername() As String


    Public Overloads Function Equals(other As DistinctComputer) As Boolean Implements IEquatable(Of DistinctComputer).Equals
        ' VB's string = treats Nothing and an empty string as equal. The other instance must not
        ' be Nothing, because its member is read directly.
        Return Computername = other.Computername
    End Function
    Public Overloads Overrides Function Equals(obj As Object) As Boolean
        Return TypeOf obj Is DistinctComputer AndAlso Equals(DirectCast(obj, DistinctComputer))
    End Function
    Public Overrides Function GetHashCode() As Integer
        ' A Nothing Computername raises NullReferenceException here, so the name must be set
        ' before the object is hashed.
        Return Computername.GetHashCode()
    End Function
End Class
End Namespace
