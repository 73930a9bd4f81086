' Runs a caller-supplied action on a repeating timer, by default every five minutes, so failed
' operations can be retried. The timer starts disabled. InitialiseRetryHandler must set the action
' before EnableRetryHandler is set to True, otherwise the first tick invokes Nothing.
Namespace DataAccess
    Public Class RetryHandler

        ''' <summary>
        ''' 5 × 60 × 1000 = 300000 milliseconds, which is five minutes.
        ''' </summary>
        Private Const RETRY_INTERVAL_DEFAULT As Integer = 5 * 60 * 1000

        Private m_retryFailedOperationsTimer As Timers.Timer

        Private m_retryAction As Action

        Private m_retryInterval As Integer

        Public Property EnableRetryHandler As Boolean
            Get
                Return m_retryFailedOperationsTimer.Enabled
            End Get
            Set(value As Boolean)
                m_retryFailedOperationsTimer.Enabled = value
            End Set
        End Property

        Public Sub New(Optional interval As Integer = RETRY_INTERVAL_DEFAULT)
            m_retryInterval = interval
            m_retryFailedOperationsTimer = New Timers.Timer(m_retryInterval)

            AddHandler m_retryFailedOperationsTimer.Elapsed, AddressOf Me.OnRetryRequired
        End Sub

        Public Sub InitialiseRetryHandler(actionToRun As System.Action)
            m_retryAction = actionToRun
        End Sub

        Private Sub OnRetryRequired(sender As Object, e As Timers.ElapsedEventArgs)
            ' Runs on a thread-pool thread. If the action takes longer than the interval, the next
            ' tick can start it again while the first run is still going.
            m_retryAction.Invoke()
        End Sub

    End Class
End Namespace
