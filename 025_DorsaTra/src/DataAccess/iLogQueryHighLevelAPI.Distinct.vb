Imports DataAccessLayer
Imports DataAccessLayer.Models.QueueObjects
Imports DataAccessLayer.Models.QueueObjects.QueryOperations
Imports DataAccessLayer.Queries.CommandBuilder
Imports DataAccessLayer.Queries.CommandBuilder.Conditions
Imports DataAccessLayer.Queries.CommandBuilder.Fields
Imports DataAccessLayer.Queries.CommandBuilder.Grouping
Imports DorsaTra.DataAccess.Caching
Imports DorsaTra.DataAccess.CustomEventArgs
Imports DorsaTra.DataAccess.DTO
Imports DorsaTra.DataAccess.DTO.QueryResults
Imports log4net
Imports ApplicationDataDLL.DAO

Namespace DataAccess
    Partial Public Class iLogQueryHighLevelAPI
        Inherits QueryHighLevelAPIBase

#Region " Overidables "
        ''' <summary>
        ''' Returns distinct printers in iLog.
        ''' </summary>
        ''' <returns></returns>
        Public Shared Async Function DistinctPrinters() As Task(Of IEnumerable(Of String))
            Dim q As New DataAccessLayer.Models.QueueObjects.QueryOperations.SimpleQueryOperation("PrintLogs")

            q.Fields.AddField("Printer")
            ' Grouping lists each printer once, however many print logs name it.
            q.Grouping.AddGrouping("Printer")

            q.BindingType = GetType(DTO.QueryResults.DistinctPrinter)
            ' MinValue to MaxValue puts no time limit on the search, so printers from every log
            ' are listed.
            q.Start = Date.MinValue
            q.End = Date.MaxValue

            Dim res = Await WarehouseLogs.ExecuteQueryAsync(q)

            ' A null or empty result gives an empty list rather than Nothing, so callers can
            ' enumerate without a check.
            If res IsNot Nothing Then
                If res.Count > 0 Then
                    ' The cast relies on the BindingType above; each bound row must be a
                    ' DistinctPrinter.
                    Return res.Cast(Of DistinctPrinter)().Select(Function(x) x.Printer).ToList()
                End If
            End If

            Return New List(Of String)
        End Function
        Public Async Function GetDistinctUserLogUsersAsync() As Task(Of IEnumerable(Of Object))
            Dim query As New SimpleQueryOperation("SecurityLogs")
            ' The record timestamp is split into separate date and time strings. No conditions are
            ' added, so every security log is returned.
            query.Fields.AddField("strftime('%Y-%m-%d', DateOfRecord)", "DateOfLog")
            query.Fields.AddField("strftime('%H:%M:%S', DateOfRecord)", "TimeOfLog")
            query.Fields.AddField("User", "Username")
            query.Fields.AddField("Hostname", "ComputerName")

            query.Fields.AddField("Action")
            query.Fields.AddField("ExtraInfo")

            query.BindingType = GetType(SecurityLogResult)

            query.Start = Date.MinValue
            query.End = Date.MaxValue

            Return Await WarehouseLogs.ExecuteQueryAsync(query)

        End Function
        Public Async Function GetDistinctViolationUsersAsync(dateOfLog As Date, Optional groupIds As List(Of Integer) = Nothing) As Task(Of IEnumerable(Of Object))
            'we are going to setup the ID's per violation because they aren't tied to each other, they exist as iLog objects.
            'which means for the full count, we want to get the total ID's, not the distinct object ID of the summary.
            'there are different types of violation: foul, liked, misc, violation.
            'As far as I can tell the FullCount should include all of these types, and then break them out in the multi component.
            'So the full count should be a property of a violation summary, but should be calculated when not filtering by violation type.

            Dim query As New SimpleQueryOperation("ViolationLogs")
            ' The join is needed only for the GroupId condition, so it is skipped when no groups
            ' are given.
            If groupIds IsNot Nothing Then
                query.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"), GetFullCommonIdQueryText("ViolationLogs"))
            End If

            ' Counts log IDs for each User and Hostname pair set by the grouping below, each ID once
            ' even when the join repeats it for several of the given groups.
            query.Fields.AddField($"{query.Table}.ID", "Count", FieldModifier.CountDistinct)
            query.Fields.AddField("User")
            query.Fields.AddField("Hostname", "Computer")
            ' The date is compared as text, so the parameter must be formatted the same way as
            ' this strftime pattern, year-month-day with zero padding. Otherwise no rows match.
            query.Conditions.AddParameter($"strftime('%Y-%m-%d', {query.Table}.DateOfRecord)", EqualityOperator.Equals, "@dateOfLog")

            query.Grouping.AddGrouping("User")
            query.Grouping.AddGrouping("Hostname")

            If groupIds IsNot Nothing Then
                query.Conditions.AddParameter("GroupId", EqualityOperator.IN, "@groupIdList")
                ' The values are bound by the names the conditions use: the date string, then the
                ' group list.
                query.Params = New Dictionary(Of String, Object) From {{"@dateOfLog", dateOfLog.ToString("yyyy-MM-dd")}, {"@groupIdList", groupIds}}
            Else
                ' Without groups only the date parameter is bound, and no join or group condition
                ' is added.
                query.Params = New Dictionary(Of String, Object) From {{"@dateOfLog", dateOfLog.ToString("yyyy-MM-dd")}}
            End If

            query.Conditions.LinkParameters(ParameterOperator.And)
            query.BindingType = GetType(ViolationCounts)
            ' The range runs from the given time to the same time on the next day. With a midnight
            ' date this covers exactly that day.
            query.Start = dateOfLog
            query.End = dateOfLog.AddDays(1)

            Dim values As IEnumerable(Of Object) = Await WarehouseLogs.ExecuteQueryAsync(query)

            Return values

        End Function
        Public Async Function GetDistinctWindowLogsAsync(dateOfLog As String, userName As String, groupId As Integer) As Task(Of IEnumerable(Of Object))
            Dim query As New SimpleQueryOperation("WindowLogs")
            ' The field is qualified with its table because the query joins a second table.
            Dim timeOfLogTableAndField As Object = BuildTableAndFieldParamerter("WindowLogs", "DateOfRecord")

            query.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"), GetFullCommonIdQueryText("WindowLogs"))

            ' Distinct on the log ID keeps rows multiplied by the group join from appearing more
            ' than once.
            query.Fields.AddField(BuildFieldWithDistinct("WindowLogs", "ID"))
            query.Fields.AddField("strftime('%H:%M:%S', " + timeOfLogTableAndField + ")", "TimeOfLog")
            query.Fields.AddField("WindowCaption")
            query.Fields.AddField("User")

            'Generate the parameters
            Dim params As New Dictionary(Of String, Object)

            'add user parameters
            AddCommonUserQueryParameters(dateOfLog, userName, Nothing, query, params, New List(Of Integer) From {groupId})

            'add where parameters for whether the tabs are finished loading
            query.Conditions.AddParameter("Status", EqualityOperator.Equals)
            ' The key must match the name of the Status condition added above.
            params.Add("@Status", 1)

            query.Params = params
            ' This is called after the last condition is added so that all conditions, including
            ' the user and group ones, are joined with AND.
            query.Conditions.LinkParameters(ParameterOperator.And)

            query.BindingType = GetType(UserWindowLogResult)

            Dim values As IEnumerable(Of Object) = Await WarehouseLogs.ExecuteQueryAsync(query)

            Return values

        End Function
        Public Async Function GetDistinctViolationsForDetailsAsync(dateOfLog As String,
                                                         userName As String, groupId As Integer) As Task(Of IEnumerable(Of Object))

            Dim dateQueryParameterField As Object = BuildTableAndFieldParamerter("ViolationLogs", "DateOfRecord")

            Dim query As New SimpleQueryOperation("ViolationLogs")
            query.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"),
                                     GetFullCommonIdQueryText("ViolationLogs"))

            query.Fields.AddField(BuildFieldWithDistinct("ViolationLogs", "ID"))
            query.Fields.AddField("strftime('%H:%M:%S', " + dateQueryParameterField + ")", "TimeOfLog")
            query.Fields.AddField("Hostname", "ComputerName")
            query.Fields.AddField("User", "Username")

            query.Fields.AddField("ViolationType", "VioType")
            query.Fields.AddField("Reason")
            query.Fields.AddField("ScreenshotLocation")
            query.Fields.AddField("Severity")
            query.Fields.AddField("Notes")

            query.Fields.AddField("ViolationStatus", "VioStatus")
            query.Fields.AddField("VideoLocation")

            query.Fields.AddField("Trigger")
            query.Fields.AddField("PolicyName")
            query.Fields.AddField("Definition")

            query.Fields.AddField("ScreenshotHash", "ScreenshotMD5")

            'Generate the parameters
            Dim params As New Dictionary(Of String, Object)

            'add user parameters
            AddCommonUserQueryParameters(dateOfLog, userName, Nothing, query, params, New List(Of Integer) From {groupId})

            query.Params = params
            query.Conditions.LinkParameters(ParameterOperator.And)

            query.BindingType = GetType(ViolationSummaryResult)

            Dim values As IEnumerable(Of Object) = Await WarehouseLogs.ExecuteQueryAsync(query)

            Return values

        End Function

        ''' <summary>
        ''' This overload builds its filters from a LogViewerQuery instead of a user name and a
        ''' single group.
        ''' </summary>
        Public Async Function GetDistinctViolationsForDetailsAsync(ByVal query As LogViewerQuery) As Task(Of IEnumerable(Of Object))

            'Initialize a new query like the one we are expecting a response for from the regular query.
            Dim violationQuery = CreateViolationQuery(True)
            ' This dictionary is filled by AddCommonQueryParameters and then bound to the query.
            Dim params = New Dictionary(Of String, Object)

            'add details so distinct only returns expected results
            AddCommonQueryParameters(query, violationQuery, params)

            violationQuery.Params = params
            violationQuery.Conditions.LinkParameters(ParameterOperator.And)

            violationQuery.BindingType = GetType(ViolationSummaryResult)

            Dim values As IEnumerable(Of Object) = Await WarehouseLogs.ExecuteQueryAsync(violationQuery)

            Return values

        End Function

#End Region

    End Class
End Namespace
