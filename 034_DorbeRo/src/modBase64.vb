Module modBase64
    ''' <summary>
    ''' Encode a string in base 64
    ''' </summary>
    ''' <param name="pString">String to ne encoded</param>
    ''' <returns>Encoded string</returns>
    Public Function ConvertStringToBase64String(pString As String) As String
        Try
            ConvertStringToBase64String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(pString))
        Catch ex As Exception
            ' A Nothing input makes GetBytes throw, so Nothing is returned.
            ConvertStringToBase64String = pString
        End Try
    End Function
    ''' <summary>
    ''' Decode a string in base 64
    ''' </summary>
    ''' <param name="pString">String to ne decoded</param>
    ''' <returns>Decoded string</returns>
    Public Function ConvertStringFromBase64String(pString As String) As String
        Try
            Dim b() As Byte = Convert.FromBase64String(pString)
            ConvertStringFromBase64String = Text.Encoding.UTF8.GetString(b)
        Catch ex As Exception
            ' Invalid Base64 or Nothing comes back unchanged, so a caller cannot tell undecoded
            ' input from decoded text.
            ConvertStringFromBase64String = pString
        End Try
    End Function

End Module
