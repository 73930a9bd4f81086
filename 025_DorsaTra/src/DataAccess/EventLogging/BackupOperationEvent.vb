' Event payload for one backup operation's outcome: a success flag, a BackupOpResult status, an
' optional exception, the run time in milliseconds and a file name, all set by the constructor.
Namespace DataAccess.EventLogging
Public Class BackupOperationEvent
    Inherits EventBase

    Public Property Succeeded As Boolean
    Public Property StatusResult As DataAccessLayer.Models.QueueObjects.DataOperations.BackupOpResult
    Public Property Failure As Exception
    Public Property RunTimeMS As Long
    Public Property Filename As String

    Public Sub New(ByVal succeeded As Boolean, ByVal status As DataAccessLayer.Models.QueueObjects.DataOperations.BackupOpResult, ByVal failure As Exception, ByVal runtime As Long, ByVal filename As String)
        ' Me. is required here because VB names are case-insensitive, so each parameter hides the
        ' property with the same name.
        Me.Succeeded = succeeded
        Me.StatusResult = status
        Me.Failure = failure
        Me.RunTimeMS = runtime
        Me.Filename = filename
    End Sub

End Class
End Namespace
