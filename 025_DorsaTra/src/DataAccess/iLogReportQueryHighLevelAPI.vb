' Builds and runs report queries over the website, application, window and violation log tables,
' and sets a binding type from the QueryResults DTOs on each query. PerformReport is the entry
' point. It picks a method from the report type and the extra-data flag: summaries run a grouped
' count query with a limit of 200, and extended reports run a per-row field listing, mostly with a
' limit of 5000. Each query starts from a SimpleQueryOperation on one log table joined to
' GroupToCommonId, then gets its fields and any report-specific conditions. The shared user,
' computer, group and date filters come last from AddQueryParameters, which must run after every
' other condition is added because it links the conditions with AND and attaches the parameter
' dictionary. Rows come back through the base class's ExecuteQueryWithLimit.
Imports DorsaTra.DataAccess.DTO.QueryResults
Imports DataAccessLayer.Models.QueueObjects.QueryOperations
Imports ApplicationDataDLL
Imports DorsaTra.DataAccess.DTO

Namespace DataAccess
Partial Public Class iLogReportQueryHighLevelAPI
    Inherits QueryHighLevelAPIBase

    ''' <summary>
    ''' Summary of websites: one row per URL with the number of log rows for it, highest first. The
    ''' limit is passed on to ExecuteQueryWithLimit unchanged, and PerformReport supplies 200.
    ''' </summary>
    Public Async Function GetTopWebsites(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As New SimpleQueryOperation("WebsiteLogs")
        ' Joins GroupToCommonId by matching the common-id text that GetFullCommonIdQueryText
        ' builds for each table. Every query in this class adds this join before its fields and
        ' conditions.
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("WebsiteLogs"))

        ' Despite its name, this holds the expression that is counted. Counting DISTINCT IDs means
        ' a log row that matches, say, three GroupToCommonId rows after the join still adds 1 to
        ' the count, not 3.
        Dim dateCondition As String = "DISTINCT(WebsiteLogs.ID)"

        ' The COUNT modifier applies to the distinct-ID expression and names the result Visited,
        ' which is the name the ordering below sorts on.
        dbQueryOP.Fields.AddField(dateCondition, "Visited", DataAccessLayer.Queries.CommandBuilder.Fields.FieldModifier.COUNT)
        dbQueryOP.Fields.AddField("URL")
        ' Grouping on URL gives each result row one URL with its own count.
        dbQueryOP.Grouping.AddGrouping("URL")

        dbQueryOP.Ordering.AddOrdering("Visited", DataAccessLayer.Queries.CommandBuilder.Ordering.SortOrder.DESCENDING)

        ' The shared filters are added only after the fields, grouping and ordering are set. This
        ' call also links the conditions with AND and stores the parameters on the operation.
        AddQueryParameters(query, dbQueryOP)
        ' DirectCast relies on the operation being usable as a RawQueryOperation and throws
        ' InvalidCastException otherwise. Here BindingType is set to the TopWebsites DTO type.
        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(DTO.QueryResults.TopWebsites)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Same shape as GetTopWebsites but over ApplicationLogs: it counts rows per Path under the
    ''' name Opened and orders highest first.
    ''' </summary>
    Public Async Function GetTopApplications(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As New SimpleQueryOperation("ApplicationLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("ApplicationLogs"))

        Dim dateCondition As String = "DISTINCT(ApplicationLogs.ID)"

        dbQueryOP.Fields.AddField(dateCondition, "Opened", DataAccessLayer.Queries.CommandBuilder.Fields.FieldModifier.COUNT)
        dbQueryOP.Fields.AddField("Path")
        dbQueryOP.Grouping.AddGrouping("Path")

        dbQueryOP.Ordering.AddOrdering("Opened", DataAccessLayer.Queries.CommandBuilder.Ordering.SortOrder.DESCENDING)

        AddQueryParameters(query, dbQueryOP)
        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(DTO.QueryResults.TopApplications)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Counts WindowLogs rows per window caption under the name Accessed, highest first.
    ''' </summary>
    Public Async Function GetTopWindowCaption(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As New SimpleQueryOperation("WindowLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("WindowLogs"))

        Dim dateCondition As String = "DISTINCT(WindowLogs.ID)"

        dbQueryOP.Fields.AddField(dateCondition, "Accessed", DataAccessLayer.Queries.CommandBuilder.Fields.FieldModifier.COUNT)
        ' The column is exposed as Caption.
        dbQueryOP.Fields.AddField("WindowCaption", "Caption")
        ' Grouping uses the output alias Caption rather than the column name, which SQLite accepts
        ' in GROUP BY. Renaming the alias on the field above means this grouping must change with
        ' it.
        dbQueryOP.Grouping.AddGrouping("Caption")

        dbQueryOP.Ordering.AddOrdering("Accessed", DataAccessLayer.Queries.CommandBuilder.Ordering.SortOrder.DESCENDING)

        AddQueryParameters(query, dbQueryOP)
        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(DTO.QueryResults.TopWindowCaptions)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Counts violation rows per User under the name Captures, highest first. PerformReport also
    ''' uses this for the summary form of ViolationCountByUser.
    ''' </summary>
    Public Async Function GetTopViolationsByUser(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As New SimpleQueryOperation("ViolationLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("ViolationLogs"))

        Dim dateCondition As String = "DISTINCT(ViolationLogs.ID)"

        dbQueryOP.Fields.AddField(dateCondition, "Captures", DataAccessLayer.Queries.CommandBuilder.Fields.FieldModifier.COUNT)
        dbQueryOP.Fields.AddField("User")
        dbQueryOP.Grouping.AddGrouping("User")

        dbQueryOP.Ordering.AddOrdering("Captures", DataAccessLayer.Queries.CommandBuilder.Ordering.SortOrder.DESCENDING)

        AddQueryParameters(query, dbQueryOP)
        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(DTO.QueryResults.TopViolationsUsers)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Counts violation rows per computer. The report type passed to PerformReport does not matter:
    ''' both TopViolatingComputers and ViolationCountByComputer use this method in summary mode.
    ''' </summary>
    Public Async Function GetTopViolationsByComputer(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As New SimpleQueryOperation("ViolationLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("ViolationLogs"))

        Dim dateCondition As String = "DISTINCT(ViolationLogs.ID)"

        dbQueryOP.Fields.AddField(dateCondition, "Captures", DataAccessLayer.Queries.CommandBuilder.Fields.FieldModifier.COUNT)
        ' Hostname is exposed as Computer, but the grouping below uses the column name Hostname.
        dbQueryOP.Fields.AddField("Hostname", "Computer")
        dbQueryOP.Grouping.AddGrouping("Hostname")

        dbQueryOP.Ordering.AddOrdering("Captures", DataAccessLayer.Queries.CommandBuilder.Ordering.SortOrder.DESCENDING)

        AddQueryParameters(query, dbQueryOP)
        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(DTO.QueryResults.TopViolationsComputers)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Counts violation rows per ViolationType, output as Type, under the name Total.
    ''' </summary>
    Public Async Function GetTopViolationsByType(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As New SimpleQueryOperation("ViolationLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("ViolationLogs"))

        ' The expression is built from the operation's Table property rather than a literal table
        ' name, so it follows whatever table the constructor was given.
        Dim dateCondition As String = "DISTINCT(" + dbQueryOP.Table + ".ID)"

        dbQueryOP.Fields.AddField(dateCondition, "Total", DataAccessLayer.Queries.CommandBuilder.Fields.FieldModifier.COUNT)
        dbQueryOP.Fields.AddField("ViolationType", "Type")

        dbQueryOP.Grouping.AddGrouping("ViolationType")

        dbQueryOP.Ordering.AddOrdering("Total", DataAccessLayer.Queries.CommandBuilder.Ordering.SortOrder.DESCENDING)

        AddQueryParameters(query, dbQueryOP)
        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(DTO.QueryResults.TopViolationsTypes)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Counts violation rows per Severity under the name Total, highest first.
    ''' </summary>
    Public Async Function GetTopViolationsBySeverity(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As New SimpleQueryOperation("ViolationLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("ViolationLogs"))

        Dim dateCondition As String = "DISTINCT(" + dbQueryOP.Table + ".ID)"

        dbQueryOP.Fields.AddField(dateCondition, "Total", DataAccessLayer.Queries.CommandBuilder.Fields.FieldModifier.COUNT)
        dbQueryOP.Fields.AddField("Severity")
        dbQueryOP.Grouping.AddGrouping("Severity")

        dbQueryOP.Ordering.AddOrdering("Total", DataAccessLayer.Queries.CommandBuilder.Ordering.SortOrder.DESCENDING)

        AddQueryParameters(query, dbQueryOP)
        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(DTO.QueryResults.TopViolationsSeverity)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Counts violation rows per Reason under the name Captures, highest first. PerformReport uses
    ''' it for the summary form of ViolationCountByPhrase.
    ''' </summary>
    Public Async Function GetTopViolationsByPhrase(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As New SimpleQueryOperation("ViolationLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("ViolationLogs"))

        Dim dateCondition As String = "DISTINCT(" + dbQueryOP.Table + ".ID)"

        dbQueryOP.Fields.AddField(dateCondition, "Captures", DataAccessLayer.Queries.CommandBuilder.Fields.FieldModifier.COUNT)
        dbQueryOP.Fields.AddField("Reason")
        dbQueryOP.Grouping.AddGrouping("Reason")

        dbQueryOP.Ordering.AddOrdering("Captures", DataAccessLayer.Queries.CommandBuilder.Ordering.SortOrder.DESCENDING)

        AddQueryParameters(query, dbQueryOP)
        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(DTO.QueryResults.TopViolationsPhrase)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Counts violation rows per ViolationStatus, output as Status, under the name Total, highest
    ''' first.
    ''' </summary>
    Public Async Function GetTopViolationsByStatus(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As New SimpleQueryOperation("ViolationLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("ViolationLogs"))

        Dim dateCondition As String = "DISTINCT(" + dbQueryOP.Table + ".ID)"

        dbQueryOP.Fields.AddField(dateCondition, "Total", DataAccessLayer.Queries.CommandBuilder.Fields.FieldModifier.COUNT)
        dbQueryOP.Fields.AddField("ViolationStatus", "Status")
        dbQueryOP.Grouping.AddGrouping("ViolationStatus")

        dbQueryOP.Ordering.AddOrdering("Total", DataAccessLayer.Queries.CommandBuilder.Ordering.SortOrder.DESCENDING)

        AddQueryParameters(query, dbQueryOP)
        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(DTO.QueryResults.TopViolationsStatus)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ' Extended Report 

    Public Function GetTopLoggedOnComputers(query As ReportQuery, Optional limit As Int32 = 0) As IEnumerable(Of Object)
        ' Returns a new, empty list without running a query, so this report yields zero rows.
        ' Neither query nor limit is read.
        Return New List(Of DTO.QueryResults.TopLoggedOnComputers)
    End Function

    ''' <summary>
    ''' These four wrappers all call PerformExtendedViolationQuery with the same arguments, so their
    ''' rows have the same fields and filters. Only the limit PerformReport passes differs: 200 for
    ''' TopViolatingUsers and 5000 for the others.
    ''' </summary>
    Public Async Function GetTopViolatingUsersExtended(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Return Await (PerformExtendedViolationQuery(query, limit))
    End Function

    Public Async Function GetTopViolatingComputersExtended(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Return Await (PerformExtendedViolationQuery(query, limit))
    End Function

    Public Async Function GetViolationCountByUserExtended(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Return Await (PerformExtendedViolationQuery(query, limit))
    End Function

    Public Async Function GetViolationCountByComputerExtended(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Return Await (PerformExtendedViolationQuery(query, limit))
    End Function

    ''' <summary>
    ''' Extended violation rows, optionally narrowed to one violation type given as text in
    ''' CustomSQLValue. The base query is built without filters so that the type condition is
    ''' registered before AddQueryParameters links every condition with AND.
    ''' </summary>
    Public Async Function GetViolationCountByViolationTypeExtended(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As SimpleQueryOperation = BuildExtendedViolationQueryWithoutParameters(query)
        Dim parameters As New Dictionary(Of String, Object)
        ' Without a custom value, every violation type within the shared filters is listed.
        If query.HasCustomSQLValueString Then
            dbQueryOP.Conditions.AddParameter("ViolationType", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.Equals)
            ' Spaces are removed before Enum.Parse, so a label with spaces can match a member name
            ' written without them. Enum.Parse is case-sensitive here and throws ArgumentException
            ' for text matching no member, which faults the returned task.
            parameters.Add("@ViolationType", CType([Enum].Parse(GetType(Definitions.CaptureType), query.CustomSQLValue.Replace(" ", "")), Definitions.CaptureType))
        End If

        AddQueryParameters(query, dbQueryOP, parameters)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Extended violation rows, optionally narrowed to the single severity named in CustomSQLValue.
    ''' </summary>
    Public Async Function GetViolationCountBySeverityExtended(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As SimpleQueryOperation = BuildExtendedViolationQueryWithoutParameters(query)
        Dim parameters As New Dictionary(Of String, Object)
        If query.HasCustomSQLValueString Then
            dbQueryOP.Conditions.AddParameter("Severity", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.Equals)
            ' Unlike the type and status variants, spaces are not stripped here. The text must
            ' match a SeverityLevel member name exactly, or be a numeric string, which Enum.Parse
            ' also accepts.
            parameters.Add("@Severity", CType([Enum].Parse(GetType(Definitions.SeverityLevel), query.CustomSQLValue), Definitions.SeverityLevel))
        End If

        AddQueryParameters(query, dbQueryOP, parameters)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Extended violation rows, optionally narrowed to one ViolationStatus parsed from
    ''' CustomSQLValue.
    ''' </summary>
    Public Async Function GetViolationCountByStatusExtended(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As SimpleQueryOperation = BuildExtendedViolationQueryWithoutParameters(query)
        Dim parameters As New Dictionary(Of String, Object)
        If query.HasCustomSQLValueString Then
            dbQueryOP.Conditions.AddParameter("ViolationStatus", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.Equals)
            ' Spaces are stripped before parsing, the same as the violation-type variant, so a
            ' label such as "Some Status" is matched against SomeStatus.
            parameters.Add("@ViolationStatus", CType([Enum].Parse(GetType(Definitions.LogViewerViolationStatus), query.CustomSQLValue.Replace(" ", "")), Definitions.LogViewerViolationStatus))
        End If

        AddQueryParameters(query, dbQueryOP, parameters)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Extended violation rows, optionally narrowed to one Reason.
    ''' </summary>
    Public Async Function GetViolationCountByPhraseExtended(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As SimpleQueryOperation = BuildExtendedViolationQueryWithoutParameters(query)
        Dim parameters As New Dictionary(Of String, Object)
        If query.HasCustomSQLValueString Then
            dbQueryOP.Conditions.AddParameter("Reason", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.Equals)
            ' The reason text is compared with Equals rather than LIKE, so only an exact phrase
            ' matches. This differs from the URL, Path and caption filters, which use LIKE.
            parameters.Add("@Reason", query.CustomSQLValue)
        End If

        AddQueryParameters(query, dbQueryOP, parameters)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Per-row website listing for extended reports: the shared ID, date, time, computer and user
    ''' columns plus URL, with no grouping or ordering.
    ''' </summary>
    Public Async Function GetTopWebsitesExtended(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As New SimpleQueryOperation("WebsiteLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("WebsiteLogs"))

        ' Adding the shared columns first puts them ahead of URL in the field list.
        GetCommonExtendedFieldsForNonViolationTables(dbQueryOP)

        dbQueryOP.Fields.AddField("URL")


        Dim parameters As New Dictionary(Of String, Object)
        If query.HasCustomSQLValueString Then
            ' LIKE lets SQL wildcards such as % in CustomSQLValue match part of a URL. Without a
            ' wildcard the whole URL must match.
            dbQueryOP.Conditions.AddParameter("URL", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.LIKE)
            parameters.Add("@URL", query.CustomSQLValue)
        End If

        AddQueryParameters(query, dbQueryOP, parameters)
        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(DTO.QueryResults.WebsiteResult)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Per-row application listing: the shared columns plus Path, optionally filtered on Path with
    ''' LIKE.
    ''' </summary>
    Public Async Function GetTopApplicationsExtended(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As New SimpleQueryOperation("ApplicationLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("ApplicationLogs"))

        GetCommonExtendedFieldsForNonViolationTables(dbQueryOP)

        dbQueryOP.Fields.AddField("Path")

        Dim parameters As New Dictionary(Of String, Object)
        If query.HasCustomSQLValueString Then
            dbQueryOP.Conditions.AddParameter("Path", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.LIKE)
            parameters.Add("@Path", query.CustomSQLValue)
        End If

        AddQueryParameters(query, dbQueryOP, parameters)
        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(DTO.QueryResults.ApplicationResult)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Per-row window listing: the shared columns plus WindowCaption as Caption. The optional LIKE
    ''' filter targets the WindowCaption column, not the alias.
    ''' </summary>
    Public Async Function GetTopWindowCaptionsExtended(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As New SimpleQueryOperation("WindowLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("WindowLogs"))

        GetCommonExtendedFieldsForNonViolationTables(dbQueryOP)

        dbQueryOP.Fields.AddField("WindowCaption", "Caption")

        Dim parameters As New Dictionary(Of String, Object)
        If query.HasCustomSQLValueString Then
            dbQueryOP.Conditions.AddParameter("WindowCaption", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.LIKE)
            parameters.Add("@WindowCaption", query.CustomSQLValue)
        End If

        AddQueryParameters(query, dbQueryOP, parameters)
        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(DTO.QueryResults.WindowCapResult)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Chooses a query from ReportType and IsExtraDataReport. Summary variants get a limit of 200
    ''' and extended variants 5000, except extended TopViolatingUsers, which gets 200, and
    ''' TopLoggedOnComputers, which passes no limit. Report types without a case reach the final
    ''' Return Nothing.
    ''' </summary>
    Public Async Function PerformReport(report As ReportRequest) As Task(Of IEnumerable(Of Object))
        Select Case report.ReportType
            Case LogViewerReportType.TopWebsites
                If report.IsExtraDataReport Then
                    Return Await GetTopWebsitesExtended(report.ReportParams, 5000)
                Else
                    Return Await GetTopWebsites(report.ReportParams, 200)
                End If
            Case LogViewerReportType.TopApplications
                If report.IsExtraDataReport Then
                    Return Await GetTopApplicationsExtended(report.ReportParams, 5000)
                Else
                    Return Await GetTopApplications(report.ReportParams, 200)
                End If
            Case LogViewerReportType.TopWindowCaptions
                If report.IsExtraDataReport Then
                    Return Await GetTopWindowCaptionsExtended(report.ReportParams, 5000)
                Else
                    Return Await GetTopWindowCaption(report.ReportParams, 200)
                End If
            ' Not awaited, because GetTopLoggedOnComputers is synchronous. The extra-data flag is
            ' not consulted for this type.
            Case LogViewerReportType.TopLoggedOnComputers
                Return GetTopLoggedOnComputers(report.ReportParams)
            Case LogViewerReportType.TopViolatingUsers
                If report.IsExtraDataReport Then
                    Return Await GetTopViolatingUsersExtended(report.ReportParams, 200)
                Else
                    Return Await GetTopViolationsByUser(report.ReportParams, 200)
                End If
            Case LogViewerReportType.TopViolatingComputers
                If report.IsExtraDataReport Then
                    Return Await GetTopViolatingComputersExtended(report.ReportParams, 5000)
                Else
                    Return Await GetTopViolationsByComputer(report.ReportParams, 200)
                End If
            Case LogViewerReportType.ViolationCountByPhrase
                If report.IsExtraDataReport Then
                    Return Await GetViolationCountByPhraseExtended(report.ReportParams, 5000)
                Else
                    Return Await GetTopViolationsByPhrase(report.ReportParams, 200)
                End If
            Case LogViewerReportType.ViolationCountByViolationType
                If report.IsExtraDataReport Then
                    Return Await GetViolationCountByViolationTypeExtended(report.ReportParams, 5000)
                Else
                    Return Await GetTopViolationsByType(report.ReportParams, 200)
                End If
            Case LogViewerReportType.ViolationCountByComputer
                If report.IsExtraDataReport Then
                    Return Await GetViolationCountByComputerExtended(report.ReportParams, 5000)
                Else
                    ' This summary branch is the same call as TopViolatingComputers. Only the
                    ' extended branches of the two report types call different methods.
                    Return Await GetTopViolationsByComputer(report.ReportParams, 200)
                End If
            Case LogViewerReportType.ViolationCountBySeverity
                If report.IsExtraDataReport Then
                    Return Await GetViolationCountBySeverityExtended(report.ReportParams, 5000)
                Else
                    Return Await GetTopViolationsBySeverity(report.ReportParams, 200)
                End If
            Case LogViewerReportType.ViolationCountByStatus
                If report.IsExtraDataReport Then
                    Return Await GetViolationCountByStatusExtended(report.ReportParams, 5000)
                Else
                    Return Await GetTopViolationsByStatus(report.ReportParams, 200)
                End If
            Case LogViewerReportType.ViolationCountByUser
                If report.IsExtraDataReport Then
                    Return Await GetViolationCountByUserExtended(report.ReportParams, 5000)
                Else
                    ' This summary branch is shared with TopViolatingUsers.
                    Return Await GetTopViolationsByUser(report.ReportParams, 200)
                End If
            Case LogViewerReportType.TopEscalatedViolations
                If report.IsExtraDataReport Then
                    Return Await GetTopEscalatedSevereViolationsExtended(report.ReportParams, 5000)
                Else
                    Return Await GetTopEscalatedSevereViolations(report.ReportParams, 200)
                End If
            Case LogViewerReportType.UnclassifiedViolations
                If report.IsExtraDataReport Then
                    Return Await GetTopUnclassifiedViolationsExtended(report.ReportParams, 5000)
                Else
                    Return Await GetTopUnclassifiedViolations(report.ReportParams, 200)
                End If
            ' The five status reports share GetAllCapturesByStatus and its extended form, and pass
            ' the status to filter on. All is passed through the same equality filter as the other
            ' values.
            Case LogViewerReportType.EscalatedViolations
                If report.IsExtraDataReport Then
                    Return Await GetAllCapturesByStatusExtended(Definitions.LogViewerViolationStatus.Escalated, report.ReportParams, 5000)
                Else
                    Return Await GetAllCapturesByStatus(Definitions.LogViewerViolationStatus.Escalated, report.ReportParams, 200)
                End If
            Case LogViewerReportType.DeniedViolations
                If report.IsExtraDataReport Then
                    Return Await GetAllCapturesByStatusExtended(Definitions.LogViewerViolationStatus.Denied, report.ReportParams, 5000)
                Else
                    Return Await GetAllCapturesByStatus(Definitions.LogViewerViolationStatus.Denied, report.ReportParams, 200)
                End If
            Case LogViewerReportType.PendingViolations
                If report.IsExtraDataReport Then
                    Return Await GetAllCapturesByStatusExtended(Definitions.LogViewerViolationStatus.Pending, report.ReportParams, 5000)
                Else
                    Return Await GetAllCapturesByStatus(Definitions.LogViewerViolationStatus.Pending, report.ReportParams, 200)
                End If
            Case LogViewerReportType.AllViolations
                If report.IsExtraDataReport Then
                    Return Await GetAllCapturesByStatusExtended(Definitions.LogViewerViolationStatus.All, report.ReportParams, 5000)
                Else
                    Return Await GetAllCapturesByStatus(Definitions.LogViewerViolationStatus.All, report.ReportParams, 200)
                End If
            Case LogViewerReportType.AllowedViolations
                If report.IsExtraDataReport Then
                    Return Await GetAllCapturesByStatusExtended(Definitions.LogViewerViolationStatus.Allowed, report.ReportParams, 5000)
                Else
                    Return Await GetAllCapturesByStatus(Definitions.LogViewerViolationStatus.Allowed, report.ReportParams, 200)
                End If
        End Select
        ' Reached only for report types without a case. Callers, PerformReportToString included,
        ' receive Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs PerformReport and turns its rows into a single string.
    ''' </summary>
    Public Async Function PerformReportToString(report As ReportRequest) As Task(Of String)
        Dim results As IEnumerable(Of Object) = Await (PerformReport(report))
        ' Passes control characters Chr(1) and Chr(2) as the last two arguments. A Nothing result
        ' from PerformReport is handed to ToSerialisedString as is.
        Return ToSerialisedString(results, True, False, Chr(1), Chr(2))
    End Function

    ''' <summary>
    ''' Builds the extended violation query with only the shared filters applied, then runs it.
    ''' Nothing report-specific can be added here, because AddQueryParameters has already linked the
    ''' conditions.
    ''' </summary>
    Public Async Function PerformExtendedViolationQuery(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As SimpleQueryOperation = BuildExtendedViolationQuery(query)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' The full extended violation query: join, the field list from GetExtendedViolationFields, the
    ''' shared filters, and binding to ExtendedViolation.
    ''' </summary>
    Private Function BuildExtendedViolationQuery(query As ReportQuery) As SimpleQueryOperation
        Dim dbQueryOP As New SimpleQueryOperation("ViolationLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("ViolationLogs"))

        GetExtendedViolationFields(dbQueryOP)
        ' Called once the fields are in place. The operation gets no other conditions, so the
        ' shared filters alone decide which rows are returned.
        AddQueryParameters(query, dbQueryOP)

        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(QueryResults.ExtendedViolation)

        Return dbQueryOP
    End Function

    ''' <summary>
    ''' Same join, fields and binding as BuildExtendedViolationQuery but with no conditions or
    ''' parameters. Callers add their own conditions and dictionary entries, then call
    ''' AddQueryParameters with that dictionary so everything is linked in one pass.
    ''' </summary>
    Private Function BuildExtendedViolationQueryWithoutParameters(query As ReportQuery) As SimpleQueryOperation
        Dim dbQueryOP As New SimpleQueryOperation("ViolationLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("ViolationLogs"))

        GetExtendedViolationFields(dbQueryOP)

        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(QueryResults.ExtendedViolation)

        Return dbQueryOP
    End Function

    ''' <summary>
    ''' Column list for extended violation rows. Aliases such as ComputerName, VioType, VioStatus
    ''' and ScreenshotMD5 rename columns in the result, and columns without an alias keep their own
    ''' names.
    ''' </summary>
    Private Sub GetExtendedViolationFields(ByRef queryOP As SimpleQueryOperation)
        ' The distinct ID is added as a plain leading field, with no alias and no COUNT modifier.
        queryOP.Fields.AddField("DISTINCT(" + queryOP.Table + ".ID)")
        ' SQLite strftime splits DateOfRecord into a year-month-day column here and a 24-hour
        ' hours:minutes:seconds column on the next line. Both are qualified with the table name so
        ' DateOfRecord is taken from the log table after the join.
        queryOP.Fields.AddField("strftime('%Y-%m-%d', " + queryOP.Table + ".DateOfRecord)", "DateOfLog")
        queryOP.Fields.AddField("strftime('%H:%M:%S', " + queryOP.Table + ".DateOfRecord)", "TimeOfLog")
        queryOP.Fields.AddField("Hostname", "ComputerName")
        queryOP.Fields.AddField("User", "UserName")
        queryOP.Fields.AddField("ViolationType", "VioType")
        queryOP.Fields.AddField("Reason", "Reason")
        queryOP.Fields.AddField("ScreenshotLocation")
        queryOP.Fields.AddField("Severity")
        queryOP.Fields.AddField("Notes")
        queryOP.Fields.AddField("ViolationStatus", "VioStatus")
        queryOP.Fields.AddField("VideoLocation")
        queryOP.Fields.AddField("Trigger")
        queryOP.Fields.AddField("PolicyName")
        queryOP.Fields.AddField("Definition")
        queryOP.Fields.AddField("ScreenshotHash", "ScreenshotMD5")
    End Sub

    ''' <summary>
    ''' Shared leading columns for the website, application and window extended listings: ID, Date,
    ''' Time, Computer (from Hostname) and User. Each caller then adds its own subject column.
    ''' </summary>
    Private Sub GetCommonExtendedFieldsForNonViolationTables(ByRef queryOP As SimpleQueryOperation)
        queryOP.Fields.AddField("DISTINCT(" + queryOP.Table + ".ID)")
        queryOP.Fields.AddField("strftime('%Y-%m-%d', " + queryOP.Table + ".DateOfRecord)", "Date")
        queryOP.Fields.AddField("strftime('%H:%M:%S', " + queryOP.Table + ".DateOfRecord)", "Time")
        queryOP.Fields.AddField("Hostname", "Computer")
        queryOP.Fields.AddField("User", "User")
    End Sub

    ''' <summary>
    ''' Overload for queries with no conditions of their own: it starts from an empty dictionary.
    ''' </summary>
    Private Sub AddQueryParameters(query As ReportQuery, ByRef queryOp As SimpleQueryOperation)
        Dim parameters As New Dictionary(Of String, Object)
        AddQueryParameters(query, queryOp, parameters)
    End Sub

    Private Sub AddQueryParameters(query As ReportQuery, ByRef queryOp As SimpleQueryOperation, ByRef parameters As Dictionary(Of String, Object))
        ' A user list gives an IN condition over UserList, and a single user gives a LIKE
        ' condition, so wildcards in it match patterns. With no user, no user condition is added.
        If query.HasUser Then
            If query.HasMultipleUser Then
                queryOp.Conditions.AddParameter("User", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.IN)
                parameters.Add("@User", query.UserList)
            Else
                queryOp.Conditions.AddParameter("User", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.LIKE)
                parameters.Add("@User", query.User)
            End If
        End If

        ' Computer filter, same rule as the user filter: IN over ComputerList for several
        ' computers, LIKE for one, and nothing when no computer is set.
        If query.HasComputer Then
            If query.HasMultipleComputer Then
                queryOp.Conditions.AddParameter("Hostname", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.IN)
                parameters.Add("@Hostname", query.ComputerList)
            Else
                queryOp.Conditions.AddParameter("Hostname", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.LIKE)
                parameters.Add("@Hostname", query.Computer)
            End If
        End If

        ' The group restriction is added only when a group list exists. GroupId must then be one
        ' of GroupListUserHasAccessTo, and without a list no group condition applies.
        If query.HasGroupList Then
            queryOp.Conditions.AddParameter("GroupId", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.IN, "@groupid")
            parameters.Add("@groupid", query.GroupListUserHasAccessTo)
        End If

        ' The date range is applied to every query. Both bounds are inclusive: greater than or
        ' equal to the start and less than or equal to the end.
        queryOp.Conditions.AddParameter(queryOp.Table + ".DateOfRecord", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.GreaterThanOrEqual, "dtStart")
        queryOp.Conditions.AddParameter(queryOp.Table + ".DateOfRecord", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.LessThanOrEqual, "dtEnd")

        ' When start and end match, the end moves one day later so the range covers that day. For
        ' example, start and end both at midnight of one day become a 24-hour window ending at the
        ' next midnight instead of a single instant.
        If query.DateStartAndDateEndMatch Then
            parameters.Add("@dtStart", query.DateStart)
            parameters.Add("@dtEnd", query.DateEnd.AddDays(1))
            ' query.DateEnd is changed too, so the End stored on the operation below matches
            ' @dtEnd. This alters the caller's ReportQuery object.
            query.DateEnd = query.DateEnd.AddDays(1)
        Else
            parameters.Add("@dtStart", query.DateStart)
            parameters.Add("@dtEnd", query.DateEnd)
        End If


        ' Start and End are also stored on the operation itself, apart from the SQL parameters,
        ' using the possibly adjusted end.
        DirectCast(queryOp, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).Start = query.DateStart
        DirectCast(queryOp, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).End = query.DateEnd

        ' Links every condition added so far with AND, including those the caller registered
        ' before this call.
        queryOp.Conditions.LinkParameters(DataAccessLayer.Queries.CommandBuilder.Conditions.ParameterOperator.AND)
        ' Params receives this dictionary, which holds the caller's entries along with the shared
        ' ones.
        DirectCast(queryOp, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).Params = parameters


    End Sub


    ''' <summary>
    ''' Counts violations per User limited to Red severity and Escalated status, highest first. Both
    ''' values go into the parameters as Integers through CInt rather than as enum values.
    ''' </summary>
    Public Async Function GetTopEscalatedSevereViolations(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As New SimpleQueryOperation("ViolationLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("ViolationLogs"))

        Dim dateCondition As String = "DISTINCT(ViolationLogs.ID)"

        dbQueryOP.Fields.AddField(dateCondition, "Total", DataAccessLayer.Queries.CommandBuilder.Fields.FieldModifier.COUNT)
        dbQueryOP.Fields.AddField("User")


        Dim parameters As New Dictionary(Of String, Object)

        ' The severity and status conditions are registered before AddQueryParameters, so its AND
        ' linking includes them with the shared filters.
        dbQueryOP.Conditions.AddParameter("Severity", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.Equals, "@severity")
        dbQueryOP.Conditions.AddParameter("ViolationStatus", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.Equals, "@status")

        parameters.Add("@severity", CInt(Definitions.SeverityLevel.Red))
        parameters.Add("@status", CInt(Definitions.LogViewerViolationStatus.Escalated))


        AddQueryParameters(query, dbQueryOP, parameters)

        ' Grouping and ordering are added after the shared filters. This is the reverse of the
        ' summary queries above, but it does not change which conditions are linked.
        dbQueryOP.Grouping.AddGrouping("User")
        dbQueryOP.Ordering.AddOrdering("Total", DataAccessLayer.Queries.CommandBuilder.Ordering.SortOrder.DESCENDING)
        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(DTO.QueryResults.TopViolations)


        Return Await ExecuteQueryWithLimit(dbQueryOP, limit)
    End Function

    ''' <summary>
    ''' Extended listing with the same Red-severity, Escalated-status filter as
    ''' GetTopEscalatedSevereViolations, on top of the full violation field list.
    ''' </summary>
    Public Async Function GetTopEscalatedSevereViolationsExtended(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As SimpleQueryOperation = BuildExtendedViolationQueryWithoutParameters(query)
        Dim parameters As New Dictionary(Of String, Object)

        dbQueryOP.Conditions.AddParameter("Severity", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.Equals, "@severity")
        dbQueryOP.Conditions.AddParameter("ViolationStatus", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.Equals, "@status")

        parameters.Add("@severity", CInt(Definitions.SeverityLevel.Red))
        parameters.Add("@status", CInt(Definitions.LogViewerViolationStatus.Escalated))

        AddQueryParameters(query, dbQueryOP, parameters)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Counts violations per User whose status is Unclassified, highest first, with the status
    ''' passed as an Integer.
    ''' </summary>
    Public Async Function GetTopUnclassifiedViolations(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As New SimpleQueryOperation("ViolationLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("ViolationLogs"))

        Dim dateCondition As String = "DISTINCT(ViolationLogs.ID)"

        dbQueryOP.Fields.AddField(dateCondition, "Total", DataAccessLayer.Queries.CommandBuilder.Fields.FieldModifier.COUNT)
        dbQueryOP.Fields.AddField("User")


        Dim parameters As New Dictionary(Of String, Object)

        ' Registered before AddQueryParameters so that the status condition is ANDed with the
        ' shared filters.
        dbQueryOP.Conditions.AddParameter("ViolationStatus", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.Equals, "@status")

        parameters.Add("@status", CInt(Definitions.LogViewerViolationStatus.Unclassified))


        AddQueryParameters(query, dbQueryOP, parameters)

        dbQueryOP.Grouping.AddGrouping("User")
        dbQueryOP.Ordering.AddOrdering("Total", DataAccessLayer.Queries.CommandBuilder.Ordering.SortOrder.DESCENDING)
        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(DTO.QueryResults.TopViolations)


        Return Await ExecuteQueryWithLimit(dbQueryOP, limit)
    End Function

    ''' <summary>
    ''' Extended listing of Unclassified violations. Unlike the status and severity variants, it has
    ''' no CustomSQLValue filter.
    ''' </summary>
    Public Async Function GetTopUnclassifiedViolationsExtended(query As ReportQuery, Optional limit As Int32 = 0) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As SimpleQueryOperation = BuildExtendedViolationQueryWithoutParameters(query)
        Dim parameters As New Dictionary(Of String, Object)

        dbQueryOP.Conditions.AddParameter("ViolationStatus", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.Equals, "@status")

        parameters.Add("@status", CInt(Definitions.LogViewerViolationStatus.Unclassified))

        AddQueryParameters(query, dbQueryOP, parameters)
        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function

    ''' <summary>
    ''' Counts violations per Severity for one status, highest first. The status goes into the
    ''' parameters as the enum value itself, not through CInt as in the escalated and unclassified
    ''' queries.
    ''' </summary>
    Private Async Function GetAllCapturesByStatus(status As Definitions.LogViewerViolationStatus, query As ReportQuery, limit As Int32) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As New SimpleQueryOperation("ViolationLogs")
        dbQueryOP.Joining.AddJoining("GroupToCommonId", iLogQueryHighLevelAPI.GetFullCommonIdQueryText("GroupToCommonId"), iLogQueryHighLevelAPI.GetFullCommonIdQueryText("ViolationLogs"))

        dbQueryOP.Fields.AddField("DISTINCT(ViolationLogs.ID)", "Total", DataAccessLayer.Queries.CommandBuilder.Fields.FieldModifier.COUNT)
        dbQueryOP.Fields.AddField("Severity")


        Dim parameters As New Dictionary(Of String, Object)

        ' An explicit parameter name, @status, is given to match the dictionary key added next.
        dbQueryOP.Conditions.AddParameter("ViolationStatus", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.Equals, "@status")
        parameters.Add("@status", status)

        AddQueryParameters(query, dbQueryOP, parameters)

        ' Grouping on Severity gives one row per severity level with its Total.
        dbQueryOP.Grouping.AddGrouping("Severity")
        dbQueryOP.Ordering.AddOrdering("Total", DataAccessLayer.Queries.CommandBuilder.Ordering.SortOrder.DESCENDING)
        DirectCast(dbQueryOP, DataAccessLayer.Models.QueueObjects.QueryOperations.RawQueryOperation).BindingType = GetType(DTO.QueryResults.TopViolationsSeverity)

        Return Await ExecuteQueryWithLimit(dbQueryOP, limit)
    End Function

    ''' <summary>
    ''' Extended rows for one status, optionally narrowed further to the severity named in
    ''' CustomSQLValue. That severity is parsed as in GetViolationCountBySeverityExtended, without
    ''' stripping spaces.
    ''' </summary>
    Private Async Function GetAllCapturesByStatusExtended(status As Definitions.LogViewerViolationStatus, query As ReportQuery, limit As Int32) As Task(Of IEnumerable(Of Object))
        Dim dbQueryOP As SimpleQueryOperation = BuildExtendedViolationQueryWithoutParameters(query)
        Dim parameters As New Dictionary(Of String, Object)

        dbQueryOP.Conditions.AddParameter("ViolationStatus", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.Equals, "@status")
        parameters.Add("@status", status)
        ' The key @Severity differs in case from @severity in the escalated queries. The two never
        ' share a dictionary, so Add does not collide.
        If query.HasCustomSQLValueString Then
            dbQueryOP.Conditions.AddParameter("Severity", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.Equals)
            parameters.Add("@Severity", CType([Enum].Parse(GetType(Definitions.SeverityLevel), query.CustomSQLValue), Definitions.SeverityLevel))
        End If
        AddQueryParameters(query, dbQueryOP, parameters)


        Return Await (ExecuteQueryWithLimit(dbQueryOP, limit))
    End Function
End Class
End Namespace
