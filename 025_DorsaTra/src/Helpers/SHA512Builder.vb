Imports System.Security.Cryptography

Namespace Global.SecurityExtensions.Hashing
    Public NotInheritable Class SHA512Builder
        ''' <summary>
        ''' The SHA-512 of 64 random bytes, as 128 lower-case hex characters.
        ''' </summary>
        Public Shared Function GenerateRandomHash() As String
            Dim seed(63) As Byte
            Using rng = RandomNumberGenerator.Create()
                rng.GetBytes(seed)
            End Using
            Using sha = SHA512.Create()
                Return String.Concat(sha.ComputeHash(seed).Select(Function(b) b.ToString("x2")))
            End Using
        End Function
    End Class
End Namespace
