' Event payload holding a file path and the file name derived from it, without directory or
' extension.
Namespace DataAccess.EventLogging
Public Class BackupFolderTrimmedEvent
    Inherits EventBase

    Public Property FilePath As String
    Public Property Filename As String

    Public Sub New(ByVal path As String)

        FilePath = path

        Filename = IO.Path.GetFileNameWithoutExtension(FilePath)

    End Sub

End Class
End Namespace
