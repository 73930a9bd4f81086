' In-memory event store: events are added to an unbounded BlockingCollection and read back
' filtered to a requested type, without ever being removed.
Imports System.Collections.Concurrent

Namespace DataAccess.EventLogging
Public Class EventLog

    Private events As BlockingCollection(Of EventBase)

    Public Sub New()
        events = New BlockingCollection(Of EventBase)
    End Sub

    Public Function FetchEvents(Of T As EventBase)() As IEnumerable(Of T)
        ' OfType is evaluated lazily and leaves the items in the collection.
        Return events.OfType(Of T)()
    End Function

    Public Function FetchAllEvents() As IEnumerable(Of EventBase)
        Return events.OfType(Of EventBase)()
    End Function

    Public Sub AddEvent(ev As EventBase)
        events.Add(ev)
    End Sub

End Class
End Namespace
