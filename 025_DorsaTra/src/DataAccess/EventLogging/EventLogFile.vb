' Persists events as one JSON array in a single file, rewriting the whole file every time an event
' is added. Setting FileLocation creates the file with an empty array if it is missing; reads use
' the file directly, so the property must be set first. Each add reads the full list, appends the
' event and writes it back, all under one lock. Writing embeds "$type" names, and reading uses
' them to rebuild each concrete EventBase subtype. Any parse failure yields an empty list, so the
' next add overwrites the file with that single event.
Imports Newtonsoft.Json
Imports System.IO
Imports System.Reflection
Imports Newtonsoft.Json.Serialization
Imports Newtonsoft.Json.Linq

Namespace DataAccess.EventLogging
Public Class EventLogFile
    Private Shared ReadOnly Logger As log4net.ILog = _
    log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Shared by flush, read and write; SyncLock is re-entrant, so the nested locks taken inside
    ''' FlushEventToDisk do not deadlock.
    ''' </summary>
    Private ReadOnly m_lockObject As New Object
    Private m_fileLocation As String

    Public Property FileLocation As String
        Get
            Return m_fileLocation
        End Get
        Set
            m_fileLocation = Value
            CreateFileIfNeeded()
        End Set
    End Property

    Public Function FetchEvents(Of T As EventBase)() As IEnumerable(Of T)
        ' Every call rereads and reparses the whole file.
        Return ReadFromDisk().OfType(Of T)()
    End Function

    Public Function FetchAllEvents() As IEnumerable(Of EventBase)
        Return ReadFromDisk()
    End Function

    Public Sub AddEvent(ev As EventBase)
        FlushEventToDisk(ev)
    End Sub

    Private Sub CreateFileIfNeeded()
        If (Not File.Exists(FileLocation)) Then
            Dim events = New List(Of EventBase)
            WriteToDisk(events)
        End If
    End Sub

    Private Sub FlushEventToDisk(ByRef ev As EventBase)
        SyncLock (m_lockObject)
            ' Holding the lock across the read, append and write keeps two concurrent adds on this
            ' instance from losing each other's event; other instances or processes are not
            ' covered.
            Dim events As List(Of EventBase) = ReadFromDisk()
            events.Add(ev)
            WriteToDisk(events)
        End SyncLock
    End Sub

    Private Sub WriteToDisk(ByRef events As List(Of EventBase))
        SyncLock (m_lockObject)

                ' TypeNameHandling.Objects adds "$type" to each event object while the list itself
                ' stays a plain JSON array, which is the form ReadFromDisk expects.
                Dim sourceData As String = JsonConvert.SerializeObject(events, _
                    New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Objects})

                 ' Some old logic, create dir for file if needed
                Dim fileDirectory As String = Path.GetDirectoryName(FileLocation)
                ' A bare file name yields an empty directory, meaning the current directory, so
                ' nothing is created.
                If (Not String.IsNullOrEmpty(fileDirectory) AndAlso Not Directory.Exists(fileDirectory)) Then
                    Directory.CreateDirectory(fileDirectory)
                End If
                File.WriteAllText(FileLocation, sourceData)
        End SyncLock
    End Sub

    Private Function ReadFromDisk() As List(Of EventBase)
        SyncLock (m_lockObject)
            ' This read sits outside the Try, so a missing file throws to the caller instead of
            ' producing an empty list.
            Dim rawText As String = File.ReadAllText(FileLocation)
            If (Not String.IsNullOrWhiteSpace(rawText)) Then
                Try
                    Dim root As JToken = JToken.Parse(rawText)
                    If (root.Type = JTokenType.Null) Then
                        Return New List(Of EventBase)
                    End If
                    Dim retObject As New List(Of EventBase)
                    ' A root that is not an array fails this cast, and the catch below treats it
                    ' like any other corrupt content.
                    For Each item As JToken In DirectCast(root, JArray)
                        retObject.Add(ReadEvent(item))
                    Next
                    Return retObject
                Catch ex As Exception
                    ' The file is not touched here; the reset only takes effect when the next add
                    ' writes the list back.
                    Logger.Info("Error parsing JSON, resetting log.")
                    Return New List(Of EventBase)
                End Try

            Else
                Return New List(Of EventBase)
            End If
        End SyncLock
    End Function

    Private Shared Function ReadEvent(item As JToken) As EventBase
        If (item.Type = JTokenType.Null) Then
            ' Null entries come back as Nothing in the list; FetchEvents drops them through
            ' OfType, but FetchAllEvents returns them.
            Return Nothing
        End If
        Dim typeName As String = CStr(item("$type"))
        ' With throwOnError set to False, a name that cannot be resolved gives Nothing instead of
        ' an exception.
        Dim eventType As Type = If(typeName Is Nothing, Nothing, Type.GetType(typeName, False))
        ' Only concrete EventBase subtypes are accepted; any other type throws, and ReadFromDisk
        ' turns that into an empty list.
        If (eventType Is Nothing OrElse eventType.IsAbstract OrElse Not GetType(EventBase).IsAssignableFrom(eventType)) Then
            Throw New JsonSerializationException("Unexpected event type in log file.")
        End If
        Return DirectCast(item.ToObject(eventType), EventBase)
    End Function

End Class
End Namespace
