' Builds and runs user and group log queries against the WarehouseLogs store, and returns rows
' mapped to result classes. Print, delete and website logs use the SimpleQueryOperation path. That
' path inner-joins the log table to GroupToCommonId, adds select fields and the matching output
' names, and fills a parameter dictionary. The conditions are then linked with AND before
' execution. The other methods call stored procedures through ComplexQueryOperation, passing an
' anonymous parameter object and a one-day Start/End window taken from the date string.
Imports DataAccessLayer.Models.QueueObjects.QueryOperations
Imports DataAccessLayer.Queries.CommandBuilder
Imports DataAccessLayer.Queries.QueryBuilder
Imports DorsaTra.DataAccess.DTO
Imports DorsaTra.DataAccess.DTO.QueryResults
Imports Utilities.Objects

Namespace DataAccess
    Partial Public Class iLogQueryHighLevelAPI
        Inherits QueryHighLevelAPIBase

        ''' <summary>
        ''' Returns one user's print logs. Because the join is an inner join on the common id, only
        ''' log rows that have a GroupToCommonId entry can come back.
        ''' </summary>
        Public Async Function GetUserPrintLogs(dateOfRecord As String, computerName As String, userName As String, groupIds As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            Dim timeLogFiields = BuildTableAndFieldParamerter("PrintLogs", "DateOfRecord")
            Dim warehouseLogsQuery As New SimpleQueryOperation("PrintLogs")
            warehouseLogsQuery.Joining.AddJoining(
                "GroupToCommonId",
                GetFullCommonIdQueryText("GroupToCommonId"),
                GetFullCommonIdQueryText("PrintLogs"),
                Joining.JoinType.InnerJoin
            )
            warehouseLogsQuery.Fields.AddField(BuildFieldWithDistinct("PrintLogs", "ID"))
            ' SQLite strftime keeps only the time of day, so a stored time part of 14:05:09 is
            ' returned as "14:05:09" under the alias TimeOfLog.
            warehouseLogsQuery.Fields.AddField("strftime('%H:%M:%S', " + timeLogFiields + ")", "TimeOfLog")
            warehouseLogsQuery.Fields.AddField("Hostname", "ComputerName")
            warehouseLogsQuery.Fields.AddField("User", "Username")
            warehouseLogsQuery.Fields.AddField("Printer")
            warehouseLogsQuery.Fields.AddField("DocumentTitle")
            warehouseLogsQuery.Fields.AddField("Pages")
            warehouseLogsQuery.Fields.AddField("Copies")
            ' Output names refer to the aliases given in Fields, such as TimeOfLog, ComputerName
            ' and Username, not to the source columns, so each must match an alias above.
            warehouseLogsQuery.Outputs.AddField("ID")
            warehouseLogsQuery.Outputs.AddField("TimeOfLog")
            warehouseLogsQuery.Outputs.AddField("ComputerName")
            warehouseLogsQuery.Outputs.AddField("Username")
            warehouseLogsQuery.Outputs.AddField("Printer")
            warehouseLogsQuery.Outputs.AddField("DocumentTitle")
            warehouseLogsQuery.Outputs.AddField("Pages")
            warehouseLogsQuery.Outputs.AddField("Copies")
            Dim dictionary As New Dictionary(Of String, Object)()
            ' Adds the date, user, computer and group filters together with their values. This has
            ' to come before LinkParameters so that the conditions it adds are joined with AND.
            AddCommonUserQueryParameters(dateOfRecord, userName, computerName, warehouseLogsQuery, dictionary, groupIds)
            ' The cast relies on SimpleQueryOperation being a RawQueryOperation. Params and
            ' BindingType are set through that type.
            DirectCast(warehouseLogsQuery, RawQueryOperation).Params = dictionary
            warehouseLogsQuery.Conditions.LinkParameters(Conditions.ParameterOperator.And)
            ' Each result row is mapped onto PrintSummaryResult, so its property names have to fit
            ' the output names listed above.
            DirectCast(warehouseLogsQuery, RawQueryOperation).BindingType = GetType(PrintSummaryResult)
            Dim value As IEnumerable(Of Object) = Await WarehouseLogs.ExecuteQueryAsync(warehouseLogsQuery)
            Return value
        End Function

        ''' <summary>
        ''' Uses the same pipeline as the print logs, but on DeleteLogs, and returns only ID, time
        ''' of day and Path mapped to UserDeletedLogsResult.
        ''' </summary>
        Public Async Function GetUserDeletedLogs(dateOfRecord As String, computerName As String, userName As String, groupIds As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            Dim timeLogFiields = BuildTableAndFieldParamerter("DeleteLogs", "DateOfRecord")
            Dim warehouseLogsQuery As New SimpleQueryOperation("DeleteLogs")
            warehouseLogsQuery.Joining.AddJoining(
                "GroupToCommonId",
                GetFullCommonIdQueryText("GroupToCommonId"),
                GetFullCommonIdQueryText("DeleteLogs"),
                Joining.JoinType.InnerJoin
            )
            warehouseLogsQuery.Fields.AddField(BuildFieldWithDistinct("DeleteLogs", "ID"))
            warehouseLogsQuery.Fields.AddField("strftime('%H:%M:%S', " + timeLogFiields + ")", "TimeOfLog")
            warehouseLogsQuery.Fields.AddField("Path")
            warehouseLogsQuery.Outputs.AddField("ID")
            warehouseLogsQuery.Outputs.AddField("TimeOfLog")
            warehouseLogsQuery.Outputs.AddField("Path")
            Dim dictionary As New Dictionary(Of String, Object)()
            AddCommonUserQueryParameters(dateOfRecord, userName, computerName, warehouseLogsQuery, dictionary, groupIds)
            DirectCast(warehouseLogsQuery, RawQueryOperation).Params = dictionary
            warehouseLogsQuery.Conditions.LinkParameters(Conditions.ParameterOperator.And)
            DirectCast(warehouseLogsQuery, RawQueryOperation).BindingType = GetType(UserDeletedLogsResult)
            Dim value As IEnumerable(Of Object) = Await WarehouseLogs.ExecuteQueryAsync(warehouseLogsQuery)
            Return value
        End Function

        Public Async Function GetAllDataForUserAndDate(dateOfRecord As String, computerName As String, userName As String, groupIds As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            ' Date.Parse throws on text it cannot read. A date-only string gives midnight, which
            ' is where the window below starts.
            Dim date1 = Date.Parse(dateOfRecord)
            ' Blank or whitespace-only computer and user names are sent to the procedure as
            ' Nothing rather than as empty text.
            Dim computer = If(String.IsNullOrWhiteSpace(computerName), Nothing, computerName)
            Dim user = If(String.IsNullOrWhiteSpace(userName), Nothing, userName)
            Dim query As ComplexQueryOperation
            ' Only Nothing selects the procedure without groups. An empty list still selects the
            ' group variant.
            If groupIds IsNot Nothing Then
                query = New ComplexQueryOperation("ds_sp_GetAllDataForUserAndDateForGroups")
                query.Params = New With {.dateOfLog = dateOfRecord, .user = user, .computer = computer, .groupid = groupIds}
            Else
                query = New ComplexQueryOperation("ds_sp_GetAllDataForUserAndDate")
                query.Params = New With {.dateOfLog = dateOfRecord, .user = user, .computer = computer}
            End If

            query.BindingType = GetType(UserDataAllLogResult)
            query.Start = date1
            ' The window spans exactly one day. A parsed value at midnight gives an End of
            ' midnight on the next day.
            query.End = date1.AddDays(1.0)
            Dim value As IEnumerable(Of Object) = Await WarehouseLogs.ExecuteStoredProcedureAsync(query)
            Return value
        End Function

        ''' <summary>
        ''' Runs the group procedure for a single group. The id is wrapped in a list because the
        ''' groupid parameter is passed as a list here, as in the per-user methods.
        ''' </summary>
        Public Async Function GetAllDataForGroupAndDate(groupId As Integer, dateOfRecord As String, limit As Integer) As Task(Of IEnumerable(Of Object))
            Dim date1 = Date.Parse(dateOfRecord)
            Dim list = New List(Of Integer)() From {
                groupId
            }

            ' The limit is passed as given. Unlike the violation history method, zero or a
            ' negative value is not replaced.
            Dim value As IEnumerable(Of Object) = Await WarehouseLogs.ExecuteStoredProcedureAsync(New ComplexQueryOperation("ds_sp_GetAllDataForGroupAndDate") With {
                .Params = New With {.dateOfLog = dateOfRecord, .groupid = list, .Limit = limit},
                .BindingType = GetType(UserDataAllLogResult),
                .Start = date1,
                .End = date1.AddDays(1.0)
            })
            Return value
        End Function

        Public Async Function GetViolationSessionHistoryForUser(dateOfRecord As String, computerName As String, userName As String, groupIds As List(Of Integer), limit As Integer) As Task(Of IEnumerable(Of Object))
            Dim date1 = Date.Parse(dateOfRecord)
            ' Zero or negative limits fall back to 1000, so a limit of 0 returns up to 1000 rows
            ' rather than none.
            If limit <= 0 Then
                limit = 1000
            End If
            Dim query As ComplexQueryOperation
            ' Unlike GetAllDataForUserAndDate, user and computer names are passed unchanged here,
            ' with no blank-to-Nothing conversion.
            If groupIds IsNot Nothing Then
                query = New ComplexQueryOperation("sp_GetViolationSessionHistoryForUserForGroups")
                query.Params = New With {.dateOfLog = dateOfRecord, .user = userName, .computer = computerName, .Limit = limit, .groupid = groupIds}
            Else
                query = New ComplexQueryOperation("sp_GetViolationSessionHistoryForUser")
                query.Params = New With {.dateOfLog = dateOfRecord, .user = userName, .computer = computerName, .Limit = limit}
            End If

            query.BindingType = GetType(ViolationSessionHistory)
            query.Start = date1
            query.End = date1.AddDays(1.0)
            Dim value As IEnumerable(Of Object) = Await WarehouseLogs.ExecuteStoredProcedureAsync(query)
            Return value
        End Function

        ''' <summary>
        ''' Returns website logs filtered by a LogViewerQuery, optionally matching URLs with LIKE,
        ''' and caps the rows through ExecuteQueryWithLimit.
        ''' </summary>
        Public Async Function GetWebsiteLogs(query As LogViewerQuery, limit As Integer) As Task(Of IEnumerable(Of Object))
            Dim AuthUserQuery = New SimpleQueryOperation("WebsiteLogs")
            AuthUserQuery.Joining.AddJoining(
                "GroupToCommonId",
                GetFullCommonIdQueryText("GroupToCommonId"),
                GetFullCommonIdQueryText("WebsiteLogs"),
                Joining.JoinType.InnerJoin
            )

            AuthUserQuery.Fields.AddField("DISTINCT(WebsiteLogs.ID)")
            GetCommonFields(AuthUserQuery)

            AuthUserQuery.Fields.AddField("URL")
            Dim CommonQueryParameters = New Dictionary(Of String, Object)()
            ' The URL condition and its @Url value are added together, and only when a search term
            ' exists. The term goes in unchanged, so any LIKE wildcards come from the caller.
            If query.HasSearchTerm() Then
                AuthUserQuery.Conditions.AddParameter("URL", Conditions.EqualityOperator.Like)
                CommonQueryParameters.Add("@Url", query.SearchTerm)
            End If

            ' Common filters are appended after the URL condition and before LinkParameters, so
            ' every condition ends up joined with AND.
            AddCommonQueryParameters(query, AuthUserQuery, CommonQueryParameters)
            AuthUserQuery.Conditions.LinkParameters(Conditions.ParameterOperator.And)
            DirectCast(AuthUserQuery, RawQueryOperation).Params = CommonQueryParameters
            DirectCast(AuthUserQuery, RawQueryOperation).BindingType = GetType(WebsiteResult)
            ' Execution goes through ExecuteQueryWithLimit instead of calling WarehouseLogs
            ' directly, so the caller's limit is applied there.
            Dim value As IEnumerable(Of Object) = Await ExecuteQueryWithLimit(AuthUserQuery, limit)
            Return value
        End Function

    End Class
End Namespace
