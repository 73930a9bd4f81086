' Raises IntervalTimeout once a day at a whole hour, and works out each delay from the clock
' rather than using a fixed period. Setting Enabled loads the delay into an auto-resetting
' System.Timers.Timer. Each elapse loads the next delay before the event is raised. Changes to the
' interval properties take effect only at the next Enabled assignment or elapse.
Imports System.Timers

Namespace Scheduling

    Public Class IntervalTimer

        Const SECOND As Long = 1000
        Const MINUTE As Long = 60 * SECOND
        Const HOUR As Long = 60 * MINUTE
        Const DAY As Long = 24 * HOUR

        Public Enum IntervalDurationType
            Hour = 0
            Day = 1
        End Enum

        Public Delegate Sub IntervalTimeoutEventHandler()


        Public Property MajorInterval As Integer

        Public Property MinorInterval As Integer

        Public Property IntervalType As IntervalDurationType

        Public Event IntervalTimeout As IntervalTimeoutEventHandler

        Public Property Enabled As Boolean
            Get
                Return m_isEnabled
            End Get
            Set(value As Boolean)
                m_isEnabled = value
                ' The delay is recalculated even when disabling, so NextInterval is refreshed on
                ' every assignment.
                StartStopTimer()
            End Set
        End Property
        ReadOnly Property NextInterval As DateTime
            Get
                Return m_nextInterval
            End Get
        End Property

        Private m_timer As Timer
        Private m_isEnabled As Boolean = False
        Private m_nextInterval As DateTime

        Public Sub New()

            m_timer = New Timer()
            AddHandler m_timer.Elapsed, AddressOf OnTimerCallback
            MajorInterval = 1
            MinorInterval = 1
            IntervalType = IntervalDurationType.Day

        End Sub

        Private Sub StartStopTimer()
            m_timer.Interval = CalculateIntervalMS()
            m_timer.Enabled = m_isEnabled
        End Sub

        Private Sub OnTimerCallback()

            ' Setting Interval on the running timer restarts its countdown, which now aims at the
            ' same hour tomorrow, before subscribers run.
            m_timer.Interval = CalculateIntervalMS()
            RaiseEvent IntervalTimeout()

        End Sub

        'Returns interval timeout in milliseconds
        Private Function CalculateIntervalMS() As Long

            Dim dailyIntervalHours As Integer

            ' Both modes give an hour of the day: Hour reads MajorInterval and Day reads
            ' MinorInterval. Any other value leaves 0, which is midnight.
            Select Case IntervalType

                Case IntervalDurationType.Hour
                    dailyIntervalHours = MajorInterval

                Case IntervalDurationType.Day
                    dailyIntervalHours = MinorInterval

            End Select

            'Round now up to the latest minute
            'Set max interval from now as 5 min to possible minimize timer drift
            Dim nextDateTimeInterval As DateTime = RoundUp(Now, TimeSpan.FromMinutes(1)).AddMinutes(5)

            ' This is the time from the padded moment to the target hour tomorrow. For example,
            ' 14:37:20 pads to 14:43, and target 3 gives 10h + 3h - 43m = 12h17m.
            Dim nextIntervalMS As Long = ((24 - nextDateTimeInterval.Hour) * HOUR) + (dailyIntervalHours * HOUR) - (nextDateTimeInterval.Minute * MINUTE) - (nextDateTimeInterval.Second * SECOND) - nextDateTimeInterval.Millisecond

            nextIntervalMS = nextIntervalMS - DAY

            ' Taking off a day gives today's time. If that is not after the padded moment,
            ' tomorrow's is kept, so the example gives 03:00 tomorrow for target 3 but 16:00 today
            ' for target 16.
            If nextIntervalMS <= 0 Then
                nextIntervalMS = ((24 - nextDateTimeInterval.Hour) * HOUR) + (dailyIntervalHours * HOUR) - (nextDateTimeInterval.Minute * MINUTE) - (nextDateTimeInterval.Second * SECOND) - nextDateTimeInterval.Millisecond
            End If

            m_nextInterval = nextDateTimeInterval.AddMilliseconds(nextIntervalMS)
            ' Measured from the real current time, so the timer fires at m_nextInterval itself.
            Return CLng((m_nextInterval - Now).TotalMilliseconds)

        End Function

        Private Function RoundUp(dateVal As DateTime, roundingInterval As TimeSpan) As DateTime
            ' Ceiling division on ticks leaves a value that is already on a boundary unchanged.
            Return New DateTime((((dateVal.Ticks + roundingInterval.Ticks - 1) \ roundingInterval.Ticks) * roundingInterval.Ticks))
        End Function

    End Class

End Namespace
