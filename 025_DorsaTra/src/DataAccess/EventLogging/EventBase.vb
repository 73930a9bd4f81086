' Base for logged events; each one is stamped with the UTC time at which it was created.
Namespace DataAccess.EventLogging
Public MustInherit Class EventBase
    Public Property TimeStamp As DateTime
    Public Sub New()
        TimeStamp = DateTime.UtcNow
    End Sub
End Class
End Namespace
