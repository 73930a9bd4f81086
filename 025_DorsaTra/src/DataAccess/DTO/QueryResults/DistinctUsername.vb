' Wraps a user name so that rows can be deduplicated. Equality and the hash code both use Username
' only, so duplicate names count as one in hashed collections. User is a read-only alias at
' position 0 that echoes Username.
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class DistinctUsername
    Implements IEquatable(Of DistinctUsername)


    <Order(0)>
    Public ReadOnly Property User() As String
        Get
            Return Username
        End Get
    End Property

    <Order(1)>
    Public Property Username() As String


    Public Overloads Function Equals(other As DistinctUsername) As Boolean Implements IEquatable(Of DistinctUsername).Equals
        ' VB's = makes a Nothing name equal to an empty one. The other instance itself must not be
        ' Nothing.
        Return Username = other.Username
    End Function
    Public Overloads Overrides Function Equals(obj As Object) As Boolean
        Return TypeOf obj Is DistinctUsername AndAlso Equals(DirectCast(obj, DistinctUsername))
    End Function
    Public Overrides Function GetHashCode() As Integer
        ' Username must be set before hashing; a Nothing value raises NullReferenceException.
        Return Username.GetHashCode()
    End Function
End Class
End Namespace
