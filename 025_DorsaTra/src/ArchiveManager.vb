Imports System.Threading
Imports DorsaTra.DataAccess
Imports DorsaTra.DataAccess.EventLogging
Imports DorsaTra.Scheduling

''' <summary>
''' Manages the loggin archiving process.
''' </summary>
Public Class ArchiveManager

    Public Delegate Sub ArchiveCompletedEventHandler(completeEvent As ArchiveCompletedEvent)
    Public Event ArchiveCompleted As ArchiveCompletedEventHandler

    Public Delegate Sub NextArchiveTimeUpdatedEventHandler(nextArchive As DateTime)
    ''' <summary>
    ''' Raised each time the next archive time is computed so that external actors can be notified.
    ''' </summary>
    Public Event NextArchiveTimeUpdated As NextArchiveTimeUpdatedEventHandler

    ''' <summary>
    ''' This defaults to DateTime.MinValue, which puts the first computed event in the past. Set
    ''' it before Enabled, or the first enable archives at once.
    ''' </summary>
    Public Property LastArchiveTime As DateTime

    Public Sub New()
        'Initialise the timer and its event handler
        m_timer = New LongRunningTimer
        AddHandler m_timer.Elapsed, AddressOf OnIntervalMet
    End Sub

    ''' <summary>
    ''' Initialise and the archive steps read this value, so a change takes effect only on the
    ''' next Enabled assignment or archive.
    ''' </summary>
    Public Property DaysInterval As Integer = 30

    Public ReadOnly Property NextArchiveTime As DateTime
        Get
            Return LastArchiveTime.AddDays(DaysInterval)
        End Get
    End Property

    ''' <summary>
    ''' The folder path where all log files reside.
    ''' </summary>
    Public Property FileLocation As String

    Dim m_timer As LongRunningTimer
    Private m_enabled As Boolean

    ''' <summary>
    ''' Every assignment reschedules the timer. Assigning True while overdue archives
    ''' synchronously inside the setter.
    ''' </summary>
    Public Property Enabled As Boolean
        Get
            Return m_enabled
        End Get
        Set(value As Boolean)
            m_enabled = value
            Initialise()
        End Set
    End Property

    ''' <summary>
    ''' After archiving, the timer interval goes back to one full DaysInterval period.
    ''' </summary>
    Public Sub ArchiveNow()
        PerformArchive()
        m_timer.Interval = GenerateMSToNextEvent()
    End Sub

    ''' <summary>
    ''' Event handler for the timer's elapsed event.
    ''' </summary>
    Private Sub OnIntervalMet()
        PerformArchive()
        m_timer.Interval = GenerateMSToNextEvent()
    End Sub

    ''' <summary>
    ''' Sets all of the properties of the underlying timer object including interval & whether it is eanbled/disabled.
    ''' </summary>
    Private Sub Initialise()
        'Compute when the next backup will be. If it is in the past then perform a backup immediately and then use 
        'ongoing interval calculations
        If m_enabled Then
            ' This is zero or negative when overdue. A last archive 40 days ago with a 30-day
            ' interval gives about minus 10 days in milliseconds.
            Dim timeNow As Long = GenerateMSToEventFirst()
            If timeNow <= 0 Then
                PerformArchive()
                timeNow = GenerateMSToNextEvent()
            End If
            m_timer.Interval = timeNow
        End If
        m_timer.Enabled = m_enabled
    End Sub


    ''' <summary>
    ''' Generates the MS (Milliseconds) until the next point in time when we are scheduled. This is used for computing when the 
    ''' timing interval should be set to next so that we run backups daily.
    ''' </summary>
    Private Function GenerateMSToNextEvent() As Long
        ' The result depends only on DaysInterval, not on the current time. 30 days gives
        ' 2,592,000,000 ms, which is beyond Int32.MaxValue, so it is returned as Long.
        Return (LastArchiveTime.AddDays(DaysInterval) - LastArchiveTime).TotalMilliseconds
    End Function

    ''' <summary>
    ''' Generates the MS (Milliseconds) until the first point in time when we are scheduled. This is used when we first begin the archive
    ''' process. If our current time is before the archive time then we perfom an archive and set the interval as for GenerateMSToNextEvent().
    ''' </summary>
    Private Function GenerateMSToEventFirst() As Long
        Return (LastArchiveTime.AddDays(DaysInterval) - DateTime.Now).TotalMilliseconds
    End Function

    ''' <summary>
    ''' Handlers of ArchiveCompleted still see the previous LastArchiveTime, because it is
    ''' updated only after that event is raised.
    ''' </summary>
    Private Sub PerformArchive()
        'Create a new ilog2 file and add its name and path to the collections file
        Dim newFileName, newFileNameNoPath As String
        ' The timestamp has one-second resolution, so two archives within the same second
        ' produce the same file name.
        newFileName = IO.Path.Combine(FileLocation, String.Format("ilog{0}.ilog2", DateTime.Now.ToString("yyyyMMdd-HHmmss")))

        'Set a new active data source for a new file and add name to collection file
        newFileNameNoPath = WarehouseLogs.AddNewActiveDatasource(newFileName)

        'Raise event to signify complete archive
        RaiseEvent ArchiveCompleted(New ArchiveCompletedEvent(newFileName, newFileNameNoPath))

        'Update archive time
        LastArchiveTime = DateTime.Now
        RaiseEvent NextArchiveTimeUpdated(LastArchiveTime)

    End Sub

End Class
