Imports ApplicationDataDLL

Namespace DataAccess.DTO
Public Class ClientLog

    Public Property Username As String
    Public Property LogData As clsLog
    Public Property TodaysDate As String
    Public Property AlertResults As String

    Public Property CommonLogId() As Integer = -1

    ''' <summary>
    ''' A closed log leaves AlertResults as it was. Any other non-violation log gives "0". A
    ''' violation gives the console flag ("1" or "0") followed by five ChrW(3)-separated fields:
    ''' email alert, log text, timestamp, reason and screenshot location.
    ''' </summary>
    Public Sub GenerateAlertResultsData()
        If Me.LogData.OpenedClosed <> "CLOSED" Then
            If Me.LogData.LogType = LogType.VIOLATIONS Then
                If Me.LogData.ViolationAlertConsoles Then
                    Me.AlertResults = "1"
                Else
                    Me.AlertResults = "0"
                End If

                ' Special check, if there is no email address then sending '0' to the server will break it.
                ' it is possible that a violation may have been recorded on the client while the email alert 
                ' was under the minimum time set by the system administrator.

                If Me.LogData.ViolationEmailAlert.Length > 0 Then
                    Me.AlertResults &= ChrW(3) & Me.LogData.ViolationEmailAlert
                Else
                    Me.AlertResults &= ChrW(3)
                End If

                ' Generate the delimited fields for this log
                Me.AlertResults &= ChrW(3) & Me.LogData.GetLogAsStringNonSerialised & ChrW(3) & Me.LogData.DateTimeStamp &
                    ChrW(3) & Me.LogData.ViolationReason & ChrW(3) & Me.LogData.ViolationScreenShotlocation

            Else
                Me.AlertResults = "0"
            End If
        End If

    End Sub

End Class
End Namespace
