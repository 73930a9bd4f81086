Imports Definitions
Imports DataAccessLayer
Imports DataAccessLayer.Models
Imports DataAccessLayer.Models.QueueObjects.QueryOperations
Imports DataAccessLayer.Queries
Imports DataAccessLayer.Queries.CommandBuilder
Imports DataAccessLayer.Queries.CommandBuilder.Joining
Imports DorsaTra.DataAccess.DTO
Imports DorsaTra.DataAccess.DTO.QueryResults

Namespace DataAccess
Partial Public Class iLogQueryHighLevelAPI
    Inherits QueryHighLevelAPIBase

#Region "Log Viewer Query Methods"

#Region "Advanced Filter Options"

    ''' <summary>
    ''' This method returns all of the users that appear in any of the audit logs
    ''' for the specified day
    ''' </summary>
    ''' <param name="queryDate">The day we want to get users for</param>
    ''' <param name="groups">The groups to limit the result to, or Nothing for all groups</param>
    ''' <returns>An enumerable containing the list of user names.  The list is returned as a collection of <see cref="DistinctUsername"/></returns>
    Public Async Function GetUsersForDate(queryDate As String, groups As List(Of Integer)) As Task(Of IEnumerable(Of Object))
        ' DateTime.Parse reads the string with the current culture and throws on Nothing or on
        ' text it cannot parse, so a bad date fails here before any query is built.
        Dim day As DateTime = DateTime.Parse(queryDate)

        Dim query As ComplexQueryOperation
        ' Only Nothing means all groups; an empty list still selects the group-filtered procedure.
        If groups IsNot Nothing Then
            query = New ComplexQueryOperation("sp_GetAllUsersForDateForGroups")
            ' The member names are the procedure's parameter names (@dateOfLog, @groupid).
            query.Params = New With {.dateOfLog = queryDate, .groupid = groups}
        Else
            query = New ComplexQueryOperation("sp_GetAllUsersForDate")
            query.Params = New With {.dateOfLog = queryDate}
        End If
        query.BindingType = GetType(DTO.QueryResults.DistinctUsername)
        ' The window covers one whole day from midnight, e.g. "2016-03-04" gives a Start of
        ' 2016-03-04 00:00 and an End of 2016-03-05 00:00. The raw string, not the parsed value,
        ' goes into Params.
        query.Start = day
        query.End = day.AddDays(1)

        Return Await WarehouseLogs.ExecuteStoredProcedureAsync(query)
    End Function

    ''' <summary>
    ''' This method returns all of the computers that appear in any of the audit logs
    ''' for the specified day
    ''' </summary>
    ''' <param name="queryDate">The day we want to get computers for</param>
    ''' <param name="groups">The groups to limit the result to, or Nothing for all groups</param>
    ''' <returns>An enumerable containing the list of computer names.  The list is returned as a collection of <see cref="DistinctComputer"/></returns>
    Public Async Function GetComputersForDate(queryDate As String, groups As List(Of Integer)) As Task(Of IEnumerable(Of Object))
        Dim day As DateTime = DateTime.Parse(queryDate)

        Dim query As ComplexQueryOperation
        If groups IsNot Nothing Then
            query = New ComplexQueryOperation("sp_GetAllComputersForDateForGroups")
            query.Params = New With {.dateOfLog = queryDate, .groupid = groups}
        Else
            query = New ComplexQueryOperation("sp_GetAllComputersForDate")
            query.Params = New With {.dateOfLog = queryDate}
        End If
        query.BindingType = GetType(DTO.QueryResults.DistinctComputer)
        query.Start = day
        query.End = day.AddDays(1)

        Return Await WarehouseLogs.ExecuteStoredProcedureAsync(query)
    End Function

    ''' <summary>
    ''' This method returns all of the computers that appear in any of the audit logs
    ''' for the specified day and user
    ''' </summary>
    ''' <param name="userName">The user we want to get computers for</param>
    ''' <param name="queryDate">The day we want to get computers for</param>
    ''' <param name="groups">The groups to limit the result to, or Nothing for all groups</param>
    ''' <returns>An enumerable containing the list of computer names.  The list is returned as a collection of <see cref="DistinctComputer"/></returns>
    Public Async Function GetComputersForUser(userName As String, queryDate As String, groups As List(Of Integer)) As Task(Of IEnumerable(Of Object))
        Dim day As DateTime = DateTime.Parse(queryDate)

        Dim query As ComplexQueryOperation
        If groups IsNot Nothing Then
            query = New ComplexQueryOperation("sp_GetAllComputersForUserAndDateForGroups")
            query.Params = New With {.dateOfLog = queryDate, .username = userName, .groupid = groups}
        Else
            query = New ComplexQueryOperation("sp_GetAllComputersForUserAndDate")
            query.Params = New With {.dateOfLog = queryDate, .username = userName}
        End If

        query.BindingType = GetType(DTO.QueryResults.DistinctComputer)
        query.Start = day
        query.End = day.AddDays(1)


        Return Await WarehouseLogs.ExecuteStoredProcedureAsync(query)
    End Function

    ''' <summary>
    ''' This works the same way as GetComputersForUser, with the user and computer roles swapped,
    ''' and returns DistinctUsername rows.
    ''' </summary>
    Public Async Function GetUsersForComputer(computerName As String, queryDate As String, groups As List(Of Integer)) As Task(Of IEnumerable(Of Object))
        Dim day As DateTime = DateTime.Parse(queryDate)

        Dim query As ComplexQueryOperation
        If groups IsNot Nothing Then
            query = New ComplexQueryOperation("sp_GetAllUsersForComputerAndDateForGroups")
            query.Params = New With {.dateOfLog = queryDate, .computer = computerName, .groupid = groups}
        Else
            query = New ComplexQueryOperation("sp_GetAllUsersForComputerAndDate")
            query.Params = New With {.dateOfLog = queryDate, .computer = computerName}
        End If
        query.BindingType = GetType(DTO.QueryResults.DistinctUsername)
        query.Start = day
        query.End = day.AddDays(1)

        Return Await WarehouseLogs.ExecuteStoredProcedureAsync(query)
    End Function

#End Region

    Public Async Function GetViolationSummary(queryDate As String, groups As List(Of Integer)) As Task(Of IEnumerable(Of Object))
        Dim time As Object
        Dim qry_obj As SimpleQueryOperation

        time = BuildTableAndFieldParamerter("ViolationLogs", "DateOfRecord")

        qry_obj = New SimpleQueryOperation("ViolationLogs")
        ' Outputs are set below, so the query is compiled in its log viewer form, which leaves
        ' this join out and filters groups by a CommonID sub-select: with groups Nothing every
        ' violation is returned, as in the print summary.
        qry_obj.Joining.AddJoining(
            "GroupToCommonId",
            GetFullCommonIdQueryText("GroupToCommonId"),
            GetFullCommonIdQueryText("ViolationLogs"),
            JoinType.InnerJoin
        )

        ' The inner join can repeat a log once for each matching group row, which is why this
        ' field is built with distinct.
        qry_obj.Fields.AddField(BuildFieldWithDistinct("ViolationLogs", "ID"))
        ' strftime is the SQLite function; it keeps only the time of day, e.g. "14:05:09", because
        ' every row comes from the same day.
        qry_obj.Fields.AddField("strftime('%H:%M:%S', " + time + ")", "TimeOfLog")
        qry_obj.Fields.AddField("Hostname", "ComputerName")
        qry_obj.Fields.AddField("User", "Username")
        qry_obj.Fields.AddField("ViolationType", "VioType")
        qry_obj.Fields.AddField("Reason")
        qry_obj.Fields.AddField("ScreenshotLocation")
        qry_obj.Fields.AddField("Severity")
        qry_obj.Fields.AddField("Notes")
        qry_obj.Fields.AddField("ViolationStatus", "VioStatus")
        qry_obj.Fields.AddField("VideoLocation")
        qry_obj.Fields.AddField("Trigger")
        qry_obj.Fields.AddField("PolicyName")
        qry_obj.Fields.AddField("Definition")
        qry_obj.Fields.AddField("ScreenshotHash", "ScreenshotMD5")

        ' These names are the aliases given in Fields above, so renaming an alias there means
        ' renaming it here too.
        qry_obj.Outputs.AddField("ID")
        qry_obj.Outputs.AddField("TimeOfLog")
        qry_obj.Outputs.AddField("ComputerName")
        qry_obj.Outputs.AddField("Username")
        qry_obj.Outputs.AddField("VioType")
        qry_obj.Outputs.AddField("Reason")
        qry_obj.Outputs.AddField("ScreenshotLocation")
        qry_obj.Outputs.AddField("Severity")
        qry_obj.Outputs.AddField("Notes")
        qry_obj.Outputs.AddField("VioStatus")
        qry_obj.Outputs.AddField("VideoLocation")
        qry_obj.Outputs.AddField("Trigger")
        qry_obj.Outputs.AddField("PolicyName")
        qry_obj.Outputs.AddField("Definition")
        qry_obj.Outputs.AddField("ScreenshotMD5")

        ' The day and group filters are added here, after the fields and the join are in place.
        Call AddCommonSummaryQueryParameters(queryDate, qry_obj, groups)

        qry_obj.BindingType = GetType(DTO.QueryResults.ViolationSummaryResult)

        Return Await WarehouseLogs.ExecuteQueryAsync(qry_obj)
    End Function

    Public Async Function GetPrintSummary(queryDate As String, groups As List(Of Integer)) As Task(Of IEnumerable(Of Object))
        Dim qry_obj As SimpleQueryOperation = New SimpleQueryOperation("PrintLogs")
        ' The join is added only when groups are given, so with Nothing, print logs that have no
        ' group row are still returned.
        If groups IsNot Nothing Then
            qry_obj.Joining.AddJoining(
                 "GroupToCommonId",
                 GetFullCommonIdQueryText("GroupToCommonId"),
                  GetFullCommonIdQueryText("PrintLogs"),
                 JoinType.InnerJoin
             )
        End If

        qry_obj.Fields.AddField("PrintLogs.ID")
        qry_obj.Fields.AddField("strftime('%H:%M:%S', PrintLogs.DateOfRecord)", "TimeOfLog")
        qry_obj.Fields.AddField("Hostname", "ComputerName")
        qry_obj.Fields.AddField("User", "Username")
        qry_obj.Fields.AddField("Printer")
        qry_obj.Fields.AddField("DocumentTitle")
        qry_obj.Fields.AddField("Pages")
        qry_obj.Fields.AddField("Copies")

        Call AddCommonSummaryQueryParameters(queryDate, qry_obj, groups)

        qry_obj.BindingType = GetType(DTO.QueryResults.PrintSummaryResult)

        Return Await WarehouseLogs.ExecuteQueryAsync(qry_obj)
    End Function


#End Region

End Class
End Namespace
