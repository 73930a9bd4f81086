' Carries the path of a completed archive and an internal datasource name, and derives the bare
' file name from that path when constructed.
Namespace DataAccess.EventLogging
Public Class ArchiveCompletedEvent
    Inherits EventBase

    Public Property FilePath As String
    Public Property Filename As String
    Public Property InternalDatasourceName As String

    Public Sub New(ByVal path As String, ByVal datasourceName As String)

        FilePath = path

        Filename = IO.Path.GetFileNameWithoutExtension(FilePath)

        InternalDatasourceName = datasourceName

    End Sub

End Class
End Namespace
