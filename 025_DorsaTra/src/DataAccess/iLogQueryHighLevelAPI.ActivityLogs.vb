' Builds and runs read-only queries over four activity log tables (application, website, print and
' delete logs), each joined to GroupToCommonId through the common id columns so group membership
' can filter the rows. Two query shapes recur. The per-user methods take one group id and a user
' name, select a time-of-day column plus a few detail fields, and execute directly on
' WarehouseLogs. The full-log methods take a LogViewerQuery, optionally add a LIKE filter on Path,
' apply the shared query parameters and run through ExecuteQueryWithLimit. Every method adds all
' its conditions and fills the parameter dictionary before calling LinkParameters, then sets
' BindingType so the untyped results are bound to a result class.
Imports DataAccessLayer
Imports DataAccessLayer.Models.QueueObjects.QueryOperations
Imports DataAccessLayer.Queries.CommandBuilder
Imports DataAccessLayer.Queries.CommandBuilder.Conditions
Imports DorsaTra.DataAccess.DTO
Imports DorsaTra.DataAccess.DTO.Components
Imports DorsaTra.DataAccess.DTO.QueryResults
Imports Taltetra.Definitions.DAO
Imports Taltetra.Definitions.DAO.IWinWatch
Imports Taltetra.Definitions.Enums
Imports DorbeRo

Namespace DataAccess
    Partial Public Class iLogQueryHighLevelAPI
        Inherits QueryHighLevelAPIBase

#Region "Resource Queries"

#Region "Application Log"
        ''' <summary>
        ''' Returns one user's application log entries within a single group, each row bound to
        ''' UserApplicationLogResult.
        ''' </summary>
        Public Async Function GetUserApplicationLogAsync(groupId As Integer, userName As String) As Task(Of IEnumerable(Of Object))
            ' The qualified column name is built once and embedded in the strftime expression,
            ' because the selected expression text is raw SQL rather than a field name.
            Dim paramName = BuildTableAndFieldParamerter("ApplicationLogs", "DateOfRecord")
            Dim baseOp As New SimpleQueryOperation("ApplicationLogs")
            ' Joining GroupToCommonId on the common id columns is what makes the group id filter
            ' added below usable against this log table.
            baseOp.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"), GetFullCommonIdQueryText("ApplicationLogs"))
            ' SQLite strftime keeps only the clock part of the timestamp, so a record stored at
            ' 2:05:09 PM is returned as TimeOfLog "14:05:09".
            baseOp.Fields.AddField("strftime('%H:%M:%S', " + paramName + ")", "TimeOfLog")
            baseOp.Fields.AddField("Path")
            baseOp.Fields.AddField("User")
            Dim queryParams = New Dictionary(Of String, Object)
            ' The helper adds both the conditions to baseOp and their values to queryParams; the
            ' two Nothing arguments leave those filters out, and the group id is wrapped in a
            ' one-element list.
            AddCommonUserQueryParameters(userName, Nothing, Nothing, baseOp, queryParams, New List(Of Integer) From {groupId})
            baseOp.Params = queryParams
            ' Linking happens only after every condition has been added, so no filter is left
            ' unlinked.
            baseOp.Conditions.LinkParameters()
            baseOp.BindingType = GetType(UserApplicationLogResult)
            Return Await WarehouseLogs.ExecuteQueryAsync(baseOp)
        End Function

        ''' <summary>
        ''' Returns application log rows matching a viewer query, capped by limit through
        ''' ExecuteQueryWithLimit.
        ''' </summary>
        Public Async Function GetFullApplicationLogAsync(queryDefinition As LogViewerQuery, limit As Integer) As Task(Of IEnumerable(Of Object))
            Dim baseOp As New SimpleQueryOperation("ApplicationLogs")
            baseOp.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"), GetFullCommonIdQueryText("ApplicationLogs"))
            ' Placing DISTINCT first makes the whole select distinct, so identical rows produced
            ' by the join collapse into one.
            baseOp.Fields.AddField("DISTINCT(ApplicationLogs.ID)")
            GetCommonFields(baseOp)
            baseOp.Fields.AddField("Path")
            Dim queryParams = New Dictionary(Of String, Object)
            ' The search term goes to LIKE unchanged; no wildcards are added, so a term without %
            ' matches only the exact path.
            If queryDefinition.HasSearchTerm() Then
                baseOp.Conditions.AddParameter("Path", EqualityOperator.[Like])
                queryParams.Add("@Path", queryDefinition.SearchTerm)
            End If
            ' Shared filters are added after the optional Path condition so both end up in the
            ' same condition set before linking.
            AddCommonQueryParameters(queryDefinition, baseOp, queryParams)
            baseOp.Conditions.LinkParameters()
            baseOp.Params = queryParams
            baseOp.BindingType = GetType(ApplicationResult)
            Return Await ExecuteQueryWithLimit(baseOp, limit)
        End Function
#End Region

#Region "Website Activity"
        ''' <summary>
        ''' Same shape as the application log query, but it selects URL from WebsiteLogs and binds
        ''' to UserWebsiteLog.
        ''' </summary>
        Public Async Function GetUserWebsiteActivityLogAsync(groupId As Integer, userName As String) As Task(Of IEnumerable(Of Object))
            Dim paramName = BuildTableAndFieldParamerter("WebsiteLogs", "DateOfRecord")
            Dim baseOp As New SimpleQueryOperation("WebsiteLogs")
            baseOp.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"), GetFullCommonIdQueryText("WebsiteLogs"))
            baseOp.Fields.AddField("strftime('%H:%M:%S', " + paramName + ")", "TimeOfLog")
            baseOp.Fields.AddField("URL")
            baseOp.Fields.AddField("User")
            Dim queryParams = New Dictionary(Of String, Object)
            AddCommonUserQueryParameters(userName, Nothing, Nothing, baseOp, queryParams, New List(Of Integer) From {groupId})
            baseOp.Params = queryParams
            baseOp.Conditions.LinkParameters()
            baseOp.BindingType = GetType(UserWebsiteLog)
            Return Await WarehouseLogs.ExecuteQueryAsync(baseOp)
        End Function
#End Region


#Region "Printer Logs"

        ''' <summary>
        ''' Returns one user's print jobs in a group, with page and copy counts, bound to
        ''' PrintSummaryResult.
        ''' </summary>
        Public Async Function GetUserPrintActivityLogAsync(groupId As Integer, userName As String) As Task(Of IEnumerable(Of Object))
            Dim paramName = BuildTableAndFieldParamerter("PrintLogs", "DateOfRecord")
            Dim baseOp As New SimpleQueryOperation("PrintLogs")
            baseOp.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"), GetFullCommonIdQueryText("PrintLogs"))

            ' The distinct ID field comes first so the join cannot return the same print job
            ' twice.
            baseOp.Fields.AddField(BuildFieldWithDistinct("PrintLogs", "ID"))
            baseOp.Fields.AddField("strftime('%H:%M:%S', " + paramName + ")", "TimeOfLog")
            ' Hostname and User are aliased so the returned column names differ from the table's
            ' own.
            baseOp.Fields.AddField("Hostname", "ComputerName")
            baseOp.Fields.AddField("User", "Username")
            baseOp.Fields.AddField("Printer")
            baseOp.Fields.AddField("DocumentTitle")
            baseOp.Fields.AddField("Pages")
            baseOp.Fields.AddField("Copies")
            Dim queryParams = New Dictionary(Of String, Object)
            AddCommonUserQueryParameters(userName, Nothing, Nothing, baseOp, queryParams, New List(Of Integer) From {groupId})
            baseOp.Params = queryParams
            baseOp.Conditions.LinkParameters()
            baseOp.BindingType = GetType(PrintSummaryResult)
            Return Await WarehouseLogs.ExecuteQueryAsync(baseOp)
        End Function
#End Region

#Region "Deleted Logs"

        ''' <summary>
        ''' Returns one user's file deletion entries in a group, bound to UserDeletedLogsResult.
        ''' </summary>
        Public Async Function GetUserDeleteActivityLogAsync(groupId As Integer, userName As String) As Task(Of IEnumerable(Of Object))
            Dim paramName = BuildTableAndFieldParamerter("DeleteLogs", "DateOfRecord")
            Dim baseOp As New SimpleQueryOperation("DeleteLogs")
            baseOp.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"), GetFullCommonIdQueryText("DeleteLogs"))

            baseOp.Fields.AddField("strftime('%H:%M:%S', " + paramName + ")", "TimeOfLog")
            baseOp.Fields.AddField("Path")
            baseOp.Fields.AddField("User")
            Dim queryParams = New Dictionary(Of String, Object)
            AddCommonUserQueryParameters(userName, Nothing, Nothing, baseOp, queryParams, New List(Of Integer) From {groupId})
            baseOp.Params = queryParams
            baseOp.Conditions.LinkParameters()
            baseOp.BindingType = GetType(UserDeletedLogsResult)
            Return Await WarehouseLogs.ExecuteQueryAsync(baseOp)
        End Function

        ''' <summary>
        ''' Mirrors the full application log query over DeleteLogs, with the same optional LIKE
        ''' filter on Path and the same row limit.
        ''' </summary>
        Public Async Function GetFullDeleteActivityLogAsync(queryDefinition As LogViewerQuery, limit As Integer) As Task(Of IEnumerable(Of Object))
            Dim baseOp As New SimpleQueryOperation("DeleteLogs")
            baseOp.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"), GetFullCommonIdQueryText("DeleteLogs"))
            baseOp.Fields.AddField("DISTINCT(DeleteLogs.ID)")
            GetCommonFields(baseOp)
            baseOp.Fields.AddField("Path")
            Dim queryParams = New Dictionary(Of String, Object)
            If queryDefinition.HasSearchTerm() Then
                baseOp.Conditions.AddParameter("Path", EqualityOperator.[Like])
                queryParams.Add("@Path", queryDefinition.SearchTerm)
            End If
            AddCommonQueryParameters(queryDefinition, baseOp, queryParams)
            baseOp.Conditions.LinkParameters()
            baseOp.Params = queryParams
            baseOp.BindingType = GetType(DeleteFileResult)
            Return Await ExecuteQueryWithLimit(baseOp, limit)
        End Function
#End Region
#End Region

    End Class

End Namespace
