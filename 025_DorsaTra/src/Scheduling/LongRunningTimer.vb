Namespace Scheduling
    Public Class LongRunningTimer

        ''' <summary>
        ''' Raised on a thread-pool thread.
        ''' </summary>
        Public Event Elapsed()

        Private m_enabled As Boolean = False
        Private m_interval As Long = 0

        Private m_timer As System.Threading.Timer

        Public Property Enabled() As Boolean
            Get
                Return m_enabled
            End Get
            Set(ByVal value As Boolean)
                m_enabled = value
                EnableTimer()
            End Set
        End Property

        Public Property Interval() As Long
            Get
                Return m_interval
            End Get
            Set(ByVal value As Long)
                m_interval = value
                SetTimer()
            End Set
        End Property

        Public Sub New()

        End Sub

        'Is called when Enabled is set. If enabling timer is starting up timer object, if disabling method destroys timer object
        Private Sub EnableTimer()
            If m_enabled Then
                'If timer already exists. Destroy it
                If m_timer IsNot Nothing Then
                    ' Recreating the timer means re-enabling always restarts the full interval.
                    DestroyTimer()
                End If

                'Create timer and set it to Elapse on specified interval
                m_timer = New System.Threading.Timer(New Threading.TimerCallback(AddressOf OnIntervalHit), Nothing, Interval, -1)
            Else
                'Stop timer by destroying it
                DestroyTimer()
            End If

        End Sub

        'Is called when Interval is set. If timer exists it restarts with given interval
        Private Sub SetTimer()
            If m_enabled Then
                ' While disabled, a new Interval is only stored and takes effect on the next
                ' enable.
                m_timer.Change(m_interval, -1)
            End If
        End Sub

        Private Sub DestroyTimer()
            If m_timer IsNot Nothing Then
                m_timer.Dispose()
                m_timer = Nothing
            End If
        End Sub

        Private Sub OnIntervalHit(ByVal objectstate As Object)
            RaiseEvent Elapsed()

            'Reset timer
            Dim t As System.Threading.Timer = m_timer
            If m_enabled AndAlso t IsNot Nothing Then
                Try
                    t.Change(Interval, -1)
                Catch ex As System.ObjectDisposedException
                End Try
            End If
        End Sub

    End Class
End Namespace
