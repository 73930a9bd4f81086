Imports ApplicationDataDLL
Imports DorsaTra.DataAccess.Models

Namespace DataAccess.Mappings
Module Groups

    ''' <summary>
    ''' Builds a GroupItem from a ClientLogGroup; RepoToInternal below maps back the other way.
    ''' </summary>
    Public Function InternalToRepo(internal As ClientLogGroup) As GroupItem

        Return New GroupItem With {
            .GroupGuid = internal.GroupId,
            .GroupName = internal.GroupName,
            .GroupType = internal.GroupType,
            .ID = If(internal.RowId > 0, internal.RowId, Nothing)
            }

    End Function

    Public Function RepoToInternal(repo As GroupItem) As ClientLogGroup
        Return New ClientLogGroup(repo.GroupGuid, repo.GroupName, repo.GroupType, repo.ID)
    End Function

End Module
End Namespace
