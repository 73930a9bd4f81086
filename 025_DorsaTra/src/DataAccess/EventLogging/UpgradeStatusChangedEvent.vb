' Event payload pairing an upgrade operation ID with its new status; Migration raises it for every
' status change except Complete.
Imports DataAccessLayer.Models.Upgrades

Namespace DataAccess.EventLogging
Public Class UpgradeStatusChangedEvent
    Inherits EventBase

    Public Property OperationID As String
    Public Property Status As UpgradingOperationStatus

    Public Sub New(ByVal opID As String, ByVal status As UpgradingOperationStatus)
        OperationID = opID
        Me.Status = status
    End Sub

End Class
End Namespace
