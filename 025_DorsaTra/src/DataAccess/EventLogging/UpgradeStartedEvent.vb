' Payload with no constructor; Migration.PerformUpgrade sets its operation ID, description and
' source and target paths.
Namespace DataAccess.EventLogging
Public Class UpgradeStartedEvent
    Inherits EventBase

    Public Property OperationID As String
    Public Property Description As String
    Public Property TargetFilePath As String
    Public Property SourceFilePath As String

End Class
End Namespace
