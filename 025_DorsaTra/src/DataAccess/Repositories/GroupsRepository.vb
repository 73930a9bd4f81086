' Keeps log groups in a SQLite file named groupData.iLogData and follows the same pattern as the
' favourites store. The constructor sets the connection string and then resolves the table against
' the groups schema, and Connection supplies a new connection from the factory for each call.
' Removal and every lookup are SimpleQueryOperation filters passed to the inherited Find. The list
' queries sort by GroupType descending.
Imports DataAccessLayer.Connection
Imports DataAccessLayer.Connection.Abstraction
Imports DataAccessLayer.Models.QueueObjects.QueryOperations
Imports DataAccessLayer.Queries.CommandBuilder.Conditions
Imports DataAccessLayer.Queries.CommandBuilder.Ordering
Imports DataAccessLayer.Repository
Imports DorsaTra.DataAccess.Models
Imports DorsaTra.DataAccess.Schema.Groups

Namespace DataAccess.Repositories
    Public Class GroupsRepository
        Inherits Repository(Of GroupItem)

        Private ReadOnly connectionString As String

        Public Sub New(fileLocation As String, Optional tableName As String = "Groups")
            MyBase.New(tableName)

            connectionString = String.Format("Data Source={0};Version=3", IO.Path.Combine(fileLocation, "groupData.iLogData"))
            Initialise()
        End Sub

        Public Overrides Function Connection() As Data.IDbConnection
            Return New ConnectionFactory().GetInactiveConnection("SQLite", connectionString)
        End Function

        ''' <summary>
        ''' Removes by GroupGuid alone, so if several rows share one GUID only the first one found
        ''' is deleted.
        ''' </summary>
        Public Overrides Sub Remove(item As GroupItem)
            Dim findOperation As New SimpleQueryOperation
            findOperation.Conditions.AddParameter("GroupGuid", EqualityOperator.Equals)
            findOperation.Params = New With {item.GroupGuid}
            Dim entries = Find(findOperation)
            MyBase.Remove(entries.FirstOrDefault)
        End Sub

        ''' <summary>
        ''' Returns Nothing, not an empty list, when groupGuid is null or empty, so callers must
        ''' check for Nothing before using the result.
        ''' </summary>
        Public Function FindByGroupGuid(groupGuid As String) As List(Of GroupItem)
            Dim filteredList As List(Of GroupItem) = Nothing
            Dim findOperation As New SimpleQueryOperation

            If Not String.IsNullOrEmpty(groupGuid) Then
                findOperation.Conditions.AddParameter("GroupGuid", EqualityOperator.Equals)
                findOperation.Params = New With {groupGuid}
                filteredList = Find(findOperation).ToList
            End If

            Return filteredList
        End Function

        Public Function GetAllGroups() As List(Of GroupItem)
            Dim findOperation As New SimpleQueryOperation
            ' No conditions are added, so every group is returned, with the highest GroupType
            ' first.
            findOperation.Ordering.AddOrdering("GroupType", SortOrder.Descending)
            Return Find(findOperation).ToList
        End Function

        Public Function GetGroupListForGuidAndName(guidList As List(Of String), nameList As List(Of String)) As List(Of GroupItem)
            Dim findOperation As New SimpleQueryOperation

            ' A dictionary is used here because the parameter names carry an @ prefix, which
            ' anonymous-type member names cannot hold.
            Dim params = New Dictionary(Of String, Object)
            findOperation.Conditions.AddParameter("GroupGuid", EqualityOperator.IN, "@groupGuidList")
            params.Add("@groupGuidList", guidList)
            findOperation.Conditions.AddParameter("GroupName", EqualityOperator.IN, "@groupNameList")
            params.Add("@groupNameList", nameList)

            ' OR rather than AND, so a row needs to match only one of the two lists; a known GUID
            ' whose group was renamed still matches.
            findOperation.Conditions.LinkParameters(ParameterOperator.OR)
            findOperation.Params = params

            findOperation.Ordering.AddOrdering("GroupType", SortOrder.Descending)
            Return Find(findOperation).ToList
        End Function

        Private Sub Initialise()
            Using connection As Data.IDbConnection = New ConnectionFactory().GetConnection("SQLite", connectionString)
                Dim schemaResolver As DBOpTranslatorBase = New SQLiteOPTranslator(connection)
                schemaResolver.ResolveSchemaToNewSchema(GroupsDefinition.GetSchema())
            End Using
        End Sub
    End Class
End Namespace
