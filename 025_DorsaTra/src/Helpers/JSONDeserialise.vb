' Turns a JSON string into an instance of the requested type using Json.NET.
Imports Newtonsoft.Json

Namespace Helpers
    Public Module JSONDeserialise

        Public Function ToObject(Of T)(ByVal stringJson As String) As T
            Return JsonConvert.DeserializeObject(Of T)(stringJson)
        End Function
    End Module
End Namespace
