Namespace DataAccess
    ''' <summary>
    ''' Implementations take and return ClientLogGroup, whose equality compares GroupId only.
    ''' </summary>
    Public Interface IGroupsHighLevelAPI

        Function GetGroupListForGuidAndName(ByVal guidList As List(Of String), ByVal nameList As List(Of String)) As List(Of ClientLogGroup)

        ''' <summary>
        ''' This method adds a new group or UPDATES it if already present with the passed GUID
        ''' </summary>
        Sub AddOrUpdateIfExists(ByVal clientGroup As ClientLogGroup)

        Function GetAllGroups() As List(Of ClientLogGroup)

    End Interface


End Namespace
