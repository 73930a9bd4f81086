' Maps client log groups to stored group items and caches stored groups by GroupId, so repeated
' adds skip a repository lookup. AddOrUpdateIfExists consults the cache, inserts unknown groups,
' updates known ones only when their name or type differ, and writes the stored row ID back onto
' the client group. Remove deletes from the repository, then evicts cache entries with the same
' GUID. One lock guards all cache access.
Imports System.Linq
Imports ApplicationDataDLL.FavouritesData
Imports DorsaTra.DataAccess
Imports DorsaTra.DataAccess.Repositories

Namespace DataAccess

Public Class GroupsHighLevelAPI
    Implements IGroupsHighLevelAPI

    Private repo As GroupsRepository

    Private ReadOnly _groupCache As Dictionary(Of String, Models.GroupItem) = New Dictionary(Of String, Models.GroupItem)
    Private ReadOnly _groupCacheLock As New Object

    Sub New()
    End Sub


    Sub New(ByVal fileLocation As String)
        repo = New GroupsRepository(fileLocation, "Groups")
    End Sub


    Public Sub AddOrUpdateIfExists(clientGroup As ClientLogGroup) Implements IGroupsHighLevelAPI.AddOrUpdateIfExists
        Dim repoItem = Mappings.Groups.InternalToRepo(clientGroup)
        Dim existingGroup = GroupFromCache(clientGroup)
        If existingGroup Is Nothing Then
            ' The repository's new row ID becomes the client group's RowId. The item is not cached
            ' here, so the next call loads it through GroupFromCache.
            clientGroup.RowId = repo.Add(repoItem)
        Else
            clientGroup.RowId = existingGroup.ID
            ' Only a changed name or type triggers a repository write; the cache entry is then
            ' refreshed with the mapped item carrying the existing ID.
            If repoItem.GroupName <> existingGroup.GroupName Or repoItem.GroupType <> existingGroup.GroupType Then
                repoItem.ID = existingGroup.ID
                repo.Update(repoItem)
                SyncLock _groupCacheLock
                    _groupCache.Item(clientGroup.GroupId) = repoItem
                End SyncLock
            End If
        End If
    End Sub

    Private Function GroupFromCache(clientGroup As ClientLogGroup) As Models.GroupItem
        Dim groupGuid = clientGroup.GroupId
        Dim repoItem As Models.GroupItem = Nothing
        SyncLock _groupCacheLock
            ' Lookups that find nothing in the repository are not cached, so a group absent from
            ' storage is queried again on every call.
            If Not _groupCache.TryGetValue(clientGroup.GroupId, repoItem) Then
                'Hasn't been cached yet - get from the Database
                repoItem = GetInternalGroupForGuid(groupGuid)
                If repoItem IsNot Nothing Then
                    _groupCache.Item(groupGuid) = repoItem
                End If
            End If
        End SyncLock
        Return repoItem
    End Function

    Public Sub Remove(ByVal rawData As ClientLogGroup)

        Dim repoGroup = Mappings.Groups.InternalToRepo(rawData)
        repo.Remove(repoGroup)

        RemoveGroupFromCache(repoGroup)

    End Sub

    Private Sub RemoveGroupFromCache(repoGroup As Models.GroupItem)
        SyncLock _groupCacheLock
            ' Keys are collected first because a Dictionary cannot be modified while it is being
            ' enumerated; matching is by GroupGuid rather than by key.
            Dim keysToRemove = (From kv In _groupCache Where kv.Value.GroupGuid = repoGroup.GroupGuid Select kv.Key).ToList()
            For Each key In keysToRemove
                _groupCache.Remove(key)
            Next
        End SyncLock
    End Sub

    Private Function GetInternalGroupForGuid(ByVal groupGuid As String) As Models.GroupItem
        Dim repoItem = repo.FindByGroupGuid(groupGuid)
        ' When several stored rows share the GUID, the first is used.
        If repoItem IsNot Nothing AndAlso repoItem.Count > 0 Then
            Return repoItem.First
        Else
            Return Nothing
        End If
    End Function

    Public Function GetAllGroups() As List(Of ClientLogGroup) Implements IGroupsHighLevelAPI.GetAllGroups
        Dim repoGroups As List(Of Models.GroupItem) = repo.GetAllGroups
        Dim response As New List(Of ClientLogGroup)
        For Each currentGroup In repoGroups
            response.Add(Mappings.Groups.RepoToInternal(currentGroup))
        Next
        Return response
    End Function


    Public Function GetGroupListForGuidAndName(ByVal guidList As List(Of String), ByVal nameList As List(Of String)) As List(Of ClientLogGroup) Implements IGroupsHighLevelAPI.GetGroupListForGuidAndName
        Dim repoGroups As List(Of Models.GroupItem) = repo.GetGroupListForGuidAndName(guidList, nameList)
        Dim response As New List(Of ClientLogGroup)
        For Each currentGroup In repoGroups
            response.Add(Mappings.Groups.RepoToInternal(currentGroup))
        Next
        Return response
    End Function

End Class

End Namespace
