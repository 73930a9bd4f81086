Imports DataAccessLayer.Models.Upgrades

Namespace DataAccess.EventLogging
Public Class UpgradeCompleteEvent
    Inherits EventBase

    Public Property OperationID As String
    Public Property Succeeded As Boolean
    Public Property Failure As Exception
    Public Property Status As UpgradingOperationStatus

    ''' <summary>
    ''' Succeeded and Status are set separately. UpgradeFailed in Migration raises this with
    ''' Succeeded True and a VerifyTarget status when the target already existed.
    ''' </summary>
    Public Sub New(ByVal opID As String, ByVal success As Boolean, ByVal status As UpgradingOperationStatus, Optional failure As Exception = Nothing)
        OperationID = opID
        Succeeded = success
        Me.Status = status
        Me.Failure = failure
    End Sub

End Class
End Namespace
