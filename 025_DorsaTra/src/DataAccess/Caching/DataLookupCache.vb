' Holds a set of values behind one lock object: Rebuild replaces the whole set, AddData adds one
' value, ContainsData tests membership, and Data returns a copy.
Namespace DataAccess.Caching

Public Class DataLookupCache(Of TData)

    Private m_DataCache As HashSet(Of TData)
    Private m_DataCacheLock As New Object

    Public ReadOnly Property Data() As HashSet(Of TData)
        Get
            SyncLock m_DataCacheLock
                ' A copy with the same comparer lets callers enumerate it without holding the
                ' lock.
                Return New HashSet(Of TData)(m_DataCache, m_DataCache.Comparer)
            End SyncLock
        End Get
    End Property


    Public Sub New()
        m_DataCache = New HashSet(Of TData)
    End Sub

    Public Function ContainsData(ByVal data As TData)
        SyncLock m_DataCacheLock
            Return m_DataCache.Contains(data)
        End SyncLock
    End Function

    Public Sub Rebuild(ByVal data As IEnumerable(Of TData))
        SyncLock m_DataCacheLock
            ' Duplicate values in the input collapse to one entry.
            m_DataCache = New HashSet(Of TData)(data)
        End SyncLock
    End Sub

    Public Sub AddData(ByVal data As TData)
        SyncLock m_DataCacheLock
            If Not m_DataCache.Contains(data) Then
                m_DataCache.Add(data)
            End If
        End SyncLock
    End Sub
End Class


End Namespace
