' Event payload for a backup start, flagging whether that backup was started automatically.
Namespace DataAccess.EventLogging
Public Class BackupStartedEvent
    Inherits EventBase

    Public Property AutomaticBackup As Boolean

    Public Sub New(ByVal isAutomaticBackup As Boolean)
        Me.AutomaticBackup = isAutomaticBackup
    End Sub

End Class
End Namespace
