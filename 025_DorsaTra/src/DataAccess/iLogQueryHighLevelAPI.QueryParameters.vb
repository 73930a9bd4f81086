' Builds the query descriptions (SimpleQueryOperation) for violation logs and for per-group
' application, website, print and file logs, using SQLite strftime to format and compare the
' DateOfRecord column. Each public method starts from a base query, adds CommonID joins and a
' DISTINCT field, adds conditions, fills a dictionary keyed by '@' names, sets Params and
' BindingType, and then passes the query to ExecuteSelectAsync. The AddCommon... helpers add each
' condition together with its value, so every placeholder needs a matching key, and most of them
' also set Start and End to the date window the query covers. The shared string helpers at the end
' produce the 'Table.Field' and 'DISTINCT(Table.Field)' text the rest relies on.
Imports ApplicationDataDLL
Imports DataAccessLayer.Models.QueueObjects.QueryOperations
Imports DataAccessLayer.Queries.CommandBuilder
Imports DataAccessLayer.Queries.CommandBuilder.Conditions
Imports DataAccessLayer.Queries.CommandBuilder.Fields
Imports DataAccessLayer.Queries.CommandBuilder.Joining
Imports DorsaTra.DataAccess.DTO.QueryResults
Imports DorsaTra.DataAccess.Caching
Imports DorsaTra.DataAccess.DTO
Imports Newtonsoft.Json

Namespace DataAccess
    Partial Public Class iLogQueryHighLevelAPI
        Inherits QueryHighLevelAPIBase

        ''' <summary>
        ''' Builds the shared violation select from ViolationLogs, left-joined to GroupToCommonId on
        ''' CommonID so that violations with no group row are kept. Several columns are given
        ''' aliases (ComputerName, Username, VioType, VioStatus, ScreenshotMD5). showDate True
        ''' formats TimeOfLog as date plus time, and False formats it as time of day only.
        ''' </summary>
        Private Function CreateViolationQuery(ByVal showDate As Boolean) As SimpleQueryOperation
            Dim vioTime = BuildTableAndFieldParamerter("ViolationLogs", "DateOfRecord")

            Dim violationQueryOperation As New SimpleQueryOperation("ViolationLogs")
            violationQueryOperation.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"),
                                                       GetFullCommonIdQueryText("ViolationLogs"), JoinType.LeftJoin)

            ' Emits DISTINCT(ViolationLogs.ID) as the first select item, which makes the whole
            ' select DISTINCT and drops duplicate rows produced by the joins.
            violationQueryOperation.Fields.AddField(BuildFieldWithDistinct("ViolationLogs", "ID"), FieldModifier.None)
            If showDate Then
                ' vioTime is 'ViolationLogs.DateOfRecord', so this yields 'YYYY-MM-DD HH:MM:SS'
                ' text under the alias TimeOfLog.
                violationQueryOperation.Fields.AddField("strftime('%Y-%m-%d %H:%M:%S', " + vioTime + ")", "TimeOfLog", FieldModifier.None)
            Else
                violationQueryOperation.Fields.AddField("strftime('%H:%M:%S', " + vioTime + ")", "TimeOfLog", FieldModifier.None)
            End If
            violationQueryOperation.Fields.AddField("Hostname", "ComputerName", FieldModifier.None)
            violationQueryOperation.Fields.AddField("User", "Username", FieldModifier.None)
            violationQueryOperation.Fields.AddField("ViolationType", "VioType", FieldModifier.None)
            violationQueryOperation.Fields.AddField("Reason", FieldModifier.None)
            violationQueryOperation.Fields.AddField("ScreenshotLocation", FieldModifier.None)
            violationQueryOperation.Fields.AddField("Severity", FieldModifier.None)
            violationQueryOperation.Fields.AddField("Notes", FieldModifier.None)
            violationQueryOperation.Fields.AddField("ViolationStatus", "VioStatus", FieldModifier.None)
            violationQueryOperation.Fields.AddField("VideoLocation", FieldModifier.None)
            violationQueryOperation.Fields.AddField("Trigger", FieldModifier.None)
            violationQueryOperation.Fields.AddField("PolicyName", FieldModifier.None)
            violationQueryOperation.Fields.AddField("Definition", FieldModifier.None)
            violationQueryOperation.Fields.AddField("ScreenshotHash", "ScreenshotMD5", FieldModifier.None)

            Return violationQueryOperation
        End Function

        Public Async Function GetViolationLogsBetweenDatesAsync(ByVal query As LogViewerQuery) _
                    As Task(Of IEnumerable(Of Object))

            ' Uses the date-and-time variant, so each row carries its full timestamp across a
            ' range that can span several days.
            Dim violationQueryOperation = CreateViolationQuery(True)


            ' This is an inner join, unlike the left join to GroupToCommonId, so only violations
            ' that have a FilterGroupUser row with the same CommonID are returned.
            violationQueryOperation.Joining.AddJoining("FilterGroupUser", GetFullCommonIdQueryText("FilterGroupUser"),
                                                       GetFullCommonIdQueryText("ViolationLogs"), JoinType.InnerJoin)

            violationQueryOperation.Conditions.AddParameter("FilterGroupUser.UserID", EqualityOperator.Equals, "@filterUserId")
            violationQueryOperation.Conditions.AddParameter("FilterGroupUser.DateOfRecord", EqualityOperator.Equals, "@nextDt")
            ' DistinctParams here is a quoted, comma-separated list of two FilterGroupUser
            ' columns, while the group methods below pass a DISTINCT(...) expression instead.
            violationQueryOperation.DistinctParams = "'FilterGroupUser.UserID', 'FilterGroupUser.DateOfRecord'"

            ' --------------------
            ' Where
            ' --------------------
            Dim parameters As New Dictionary(Of String, Object)

            ' Adds the user, computer, date-range and group filters and their values into this
            ' same dictionary and sets Start and End. It can also move query.DateEnd forward by
            ' one day.
            AddCommonQueryParameters(query, violationQueryOperation, parameters)
            violationQueryOperation.Params = parameters
            violationQueryOperation.BindingType = GetType(ViolationSummaryResult)

            Return Await ExecuteSelectAsync(violationQueryOperation)
        End Function

        ''' <summary>
        ''' The four GetGroup...LogsAsync methods share one shape: a base query, an inner join to a
        ''' Distinct... table on CommonID, a left join to GroupToCommonId, a DISTINCT key field, and
        ''' equality conditions for one record date and one group. dateOfLog is compared directly
        ''' with DateOfRecord, with no strftime, so it must equal the stored text exactly.
        ''' </summary>
        Public Async Function GetGroupApplicationLogsAsync(ByVal groupId As Integer, ByVal dateOfLog As String) _
            As Task(Of IEnumerable(Of Object))
            Dim selectQuery = GetBaseApplicationLogsQuery()

            ' Joins DistinctApplication through its "Application" column against
            ' ApplicationLogs.CommonID, not through a CommonID column.
            selectQuery.Joining.AddJoining("DistinctApplication", "Application",
                                           GetFullCommonIdQueryText("ApplicationLogs"), JoinType.InnerJoin)
            selectQuery.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"),
                                   GetFullCommonIdQueryText("ApplicationLogs"), JoinType.LeftJoin)

            selectQuery.Fields.AddField(BuildFieldWithDistinct("DistinctApplication", "ID"), FieldModifier.None)
            ' The same DISTINCT(DistinctApplication.ID) text serves both as the select field and
            ' as DistinctParams.
            selectQuery.DistinctParams = BuildFieldWithDistinct("DistinctApplication", "ID")

            Dim parameters As New Dictionary(Of String, Object) From {{"@dateOfLog", dateOfLog}, {"@groupId", groupId}}
            selectQuery.Conditions.AddParameter("DistinctApplication.DateOfRecord", EqualityOperator.Equals, "@dateOfLog")
            ' GroupToCommonId is left-joined, but this equality on GroupId still drops logs with
            ' no group row, because their GroupId is NULL.
            selectQuery.Conditions.AddParameter("GroupToCommonId.GroupId", EqualityOperator.Equals, "@groupId")
            selectQuery.Params = parameters
            selectQuery.BindingType = GetType(ApplicationResult)

            Return Await ExecuteSelectAsync(selectQuery)
        End Function

        Public Async Function GetGroupWebsiteLogsAsync(ByVal groupId As Integer, ByVal dateOfLog As String) _
            As Task(Of IEnumerable(Of Object))
            Dim selectQuery = GetBaseWebsiteLogsQuery()

            ' Joins DistinctWebsite through its "Website" column against WebsiteLogs.CommonID.
            selectQuery.Joining.AddJoining("DistinctWebsite", "Website", GetFullCommonIdQueryText("WebsiteLogs"),
                                           JoinType.InnerJoin)
            selectQuery.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"),
                                           GetFullCommonIdQueryText("WebsiteLogs"), JoinType.LeftJoin)

            selectQuery.Fields.AddField(BuildFieldWithDistinct("DistinctWebsite", "ID"), FieldModifier.None)
            selectQuery.DistinctParams = BuildFieldWithDistinct("DistinctWebsite", "ID")

            Dim parameters As New Dictionary(Of String, Object) From {{"@dateOfLog", dateOfLog}, {"@groupId", groupId}}
            selectQuery.Conditions.AddParameter("DistinctWebsite.DateOfRecord", EqualityOperator.Equals, "@dateOfLog")
            selectQuery.Conditions.AddParameter("GroupToCommonId.GroupId", EqualityOperator.Equals, "@groupId")

            selectQuery.Params = parameters
            selectQuery.BindingType = GetType(WebsiteResult)

            Return Await ExecuteSelectAsync(selectQuery)
        End Function

        Public Async Function GetGroupPrintLogsAsync(ByVal groupId As Integer, ByVal dateOfLog As String) _
                    As Task(Of IEnumerable(Of Object))
            ' Print logs use FilenameKeyID rather than ID as the DISTINCT key.
            Dim selectQuery = GetBasePrintLogsQuery()
            selectQuery.Fields.AddField(BuildFieldWithDistinct("DistinctPrint", "FilenameKeyID"), FieldModifier.None)
            selectQuery.DistinctParams = BuildFieldWithDistinct("DistinctPrint", "FilenameKeyID")

            selectQuery.Joining.AddJoining("DistinctPrint", GetFullCommonIdQueryText("DistinctPrint"),
                                           GetFullCommonIdQueryText("PrintLogs"), JoinType.InnerJoin)
            selectQuery.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"),
                                           GetFullCommonIdQueryText("PrintLogs"), JoinType.LeftJoin)

            Dim parameters As New Dictionary(Of String, Object) From {{"@dateOfLog", dateOfLog}, {"@groupId", groupId}}
            selectQuery.Conditions.AddParameter("DistinctPrint.DateOfRecord", EqualityOperator.Equals, "@dateOfLog")
            selectQuery.Conditions.AddParameter("GroupToCommonId.GroupId", EqualityOperator.Equals, "@groupId")

            selectQuery.Params = parameters
            selectQuery.BindingType = GetType(PrintedDocumentResult)

            Return Await ExecuteSelectAsync(selectQuery)
        End Function

        Public Async Function GetGroupDeletedLogsAsync(ByVal groupId As Integer, ByVal dateOfLog As String) _
                    As Task(Of IEnumerable(Of Object))
            ' Works like the print method, but for FileAndFolderLogs through DistinctFile, and
            ' binds rows to DeleteFileResult.
            Dim selectQuery = GetBaseFileAndFoldersLogsQuery()
            selectQuery.Fields.AddField(BuildFieldWithDistinct("DistinctFile", "FilenameKeyID"), FieldModifier.None)
            selectQuery.DistinctParams = BuildFieldWithDistinct("DistinctFile", "FilenameKeyID")

            selectQuery.Joining.AddJoining("DistinctFile", GetFullCommonIdQueryText("DistinctFile"),
                                           GetFullCommonIdQueryText("FileAndFolderLogs"), JoinType.InnerJoin)
            selectQuery.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"),
                                           GetFullCommonIdQueryText("FileAndFolderLogs"), JoinType.LeftJoin)

            Dim parameters As New Dictionary(Of String, Object) From {{"@dateOfLog", dateOfLog}, {"@groupId", groupId}}
            selectQuery.Conditions.AddParameter("DistinctFile.DateOfRecord", EqualityOperator.Equals, "@dateOfLog")
            selectQuery.Conditions.AddParameter("GroupToCommonId.GroupId", EqualityOperator.Equals, "@groupId")

            selectQuery.Params = parameters
            selectQuery.BindingType = GetType(DeleteFileResult)

            Return Await ExecuteSelectAsync(selectQuery)
        End Function

        Private Sub AddCommonUserQueryParameters(ByVal dateOfLog As String, ByVal username As String,
                                            ByVal computer As String, ByRef queryOp As SimpleQueryOperation,
                                            ByVal parameters As Dictionary(Of String, Object),
                                            Optional groupIdList As List(Of Integer) = Nothing)

            ' DateTime.Parse throws FormatException on unreadable text, before any condition is
            ' added.
            Dim date1 As DateTime = DateTime.Parse(dateOfLog)
            Dim dateAsString = BuildTableAndFieldParamerter(queryOp.Table, "DateOfRecord")

            ' Compares only the date part, strftime('%Y-%m-%d', Table.DateOfRecord) = @dateOfLog,
            ' so dateOfLog must use that year-month-day form to match. With an empty Table, the
            ' column is the bare DateOfRecord.
            queryOp.Conditions.AddParameter("strftime('%Y-%m-%d', " + dateAsString + ")", EqualityOperator.Equals, "@dateOfLog")
            parameters.Add("@dateOfLog", dateOfLog)

            ' A blank or whitespace-only user or computer adds no filter at all.
            If Not String.IsNullOrWhiteSpace(username) Then
                queryOp.Conditions.AddParameter("User", EqualityOperator.Equals)
                parameters.Add("@User", username)
            End If

            If Not String.IsNullOrWhiteSpace(computer) Then
                queryOp.Conditions.AddParameter("Hostname", EqualityOperator.Equals)
                parameters.Add("@Hostname", computer)
            End If

            ' Only Nothing skips the group filter; an empty list still adds the IN condition.
            If groupIdList IsNot Nothing Then
                queryOp.Conditions.AddParameter("GroupId", EqualityOperator.IN, "@groupIdList")
                parameters.Add("@groupIdList", groupIdList)
            End If


            ' Example: a dateOfLog for day D gives Start = D at midnight and End = D plus one day,
            ' a one-day window.
            queryOp.Start = date1
            queryOp.End = date1.AddDays(1)
        End Sub

        ''' <summary>
        ''' Adds a GroupId IN condition and its value when groupIdList is given. With Nothing, it
        ''' changes neither queryOp nor parameters.
        ''' </summary>
        Private Sub AddCommonDateRangeQueryParameters(ByVal fromDate As String, ByVal toDate As String,
                                            ByRef queryOp As SimpleQueryOperation,
                                            ByVal parameters As Dictionary(Of String, Object),
                                            Optional groupIdList As List(Of Integer) = Nothing)

            If groupIdList IsNot Nothing Then
                queryOp.Conditions.AddParameter("GroupId", EqualityOperator.IN, "@groupIdList")
                parameters.Add("@groupIdList", groupIdList)
            End If

        End Sub


        ''' <summary>
        ''' parameterValue is either a plain date or three parts joined by the character with code
        ''' 2: a date, a mode, and a comma list of names. Mode "comp" filters Hostname IN the list,
        ''' and any other mode filters Username IN it. Unlike the other helpers, this one builds its
        ''' own dictionary, links the conditions with AND and assigns Params itself.
        ''' </summary>
        Private Sub AddCommonSummaryQueryParameters(parameterValue As String,
                                            ByRef queryOp As SimpleQueryOperation,
                                            ByVal groupIdList As List(Of Integer))

            Dim parameters As New Dictionary(Of String, Object)
            ' The separator is only checked for presence. After the split, parts 1 and 2 are
            ' indexed directly, so a value with the separator but fewer than three parts throws
            ' IndexOutOfRangeException.
            Dim parameterValueSplit = parameterValue.Contains(ChrW(2))
            ' date1 starts as the default DateTime but is overwritten by a parse in both branches
            ' below.
            Dim date1 As DateTime = New DateTime

            'Add date of log paramater
            queryOp.Conditions.AddParameter(
                "strftime('%Y-%m-%d', " + queryOp.Table + ".DateOfRecord)", EqualityOperator.Equals, "@dateOfLog")


            If parameterValueSplit Then
                Dim dateValueSplit = parameterValue.Split(ChrW(2))
                If (dateValueSplit(1) = "comp") Then
                    queryOp.Conditions.AddParameter("Hostname", EqualityOperator.IN, "@hostnameList")
                    ' Example: the parts "D", "comp", "PC1,PC2" give @hostnameList = ["PC1",
                    ' "PC2"] and @dateOfLog = "D".
                    parameters.Add("@hostnameList", dateValueSplit(2).Split(","c).ToList())
                Else
                    queryOp.Conditions.AddParameter("Username", EqualityOperator.IN, "@usernameList")
                    parameters.Add("@usernameList", dateValueSplit(2).Split(","c).ToList())
                End If
                parameters.Add("@dateOfLog", dateValueSplit(0))
                date1 = DateTime.Parse(dateValueSplit(0))

            Else
                parameters.Add("@dateOfLog", parameterValue)
                date1 = DateTime.Parse(parameterValue)
            End If

            If groupIdList IsNot Nothing Then
                queryOp.Conditions.AddParameter("GroupId", EqualityOperator.IN, "@groupIdList")
                parameters.Add("@groupIdList", groupIdList)
            End If

            queryOp.Conditions.LinkParameters(ParameterOperator.AND)
            ' Replaces any Params already on queryOp with this method's dictionary.
            queryOp.Params = parameters
            ' Same one-day window as above: from midnight of the parsed date up to, but not
            ' including, the next day.
            queryOp.Start = date1
            queryOp.End = date1.AddDays(1)

        End Sub

        ''' <summary>
        ''' Turns a LogViewerQuery into conditions. A single user or computer is matched with LIKE,
        ''' and several are matched with IN over the list.
        ''' </summary>
        Private Sub AddCommonQueryParameters(ByVal query As LogViewerQuery,
                                             ByRef queryOp As SimpleQueryOperation,
                                             ByRef parameters As Dictionary(Of String, Object))
            If query.HasUser() Then
                If query.HasMultipleUser() Then
                    queryOp.Conditions.AddParameter("User", EqualityOperator.IN)
                    parameters.Add("@User", query.UserList)
                Else
                    queryOp.Conditions.AddParameter("User", EqualityOperator.Like)
                    parameters.Add("@User", query.User)
                End If
            End If
            If query.HasComputer() Then
                If query.HasMultipleComputer() Then
                    queryOp.Conditions.AddParameter("Hostname", EqualityOperator.IN)
                    parameters.Add("@Hostname", query.ComputerList)
                Else
                    queryOp.Conditions.AddParameter("Hostname", EqualityOperator.Like)
                    parameters.Add("@Hostname", query.Computer)
                End If
            End If
            ' The date range is half-open on Table.DateOfRecord: rows at or after the start and
            ' strictly before the end.
            queryOp.Conditions.AddParameter(queryOp.Table + ".DateOfRecord", EqualityOperator.GreaterThanOrEqual,
                                            "dtStart")
            queryOp.Conditions.AddParameter(queryOp.Table + ".DateOfRecord", EqualityOperator.LessThan, "dtEnd")
            ' When start and end match, the end moves one day later so that the single day is
            ' covered; for example, start = end = D gives the range D up to D plus one day.
            ' query.DateEnd is changed too, so both queryOp.End below and the caller's query
            ' object see the moved end.
            If query.DateStartAndDateEndMatch Then
                parameters.Add("@dtStart", query.DateStart)
                parameters.Add("@dtEnd", query.DateEnd.AddDays(1))
                query.DateEnd = query.DateEnd.AddDays(1)
            Else
                parameters.Add("@dtStart", query.DateStart)
                parameters.Add("@dtEnd", query.DateEnd)
            End If

            ' Restricts rows to the groups in GroupListUserHasAccessTo.
            If query.HasGroupList Then
                queryOp.Conditions.AddParameter("GroupId", EqualityOperator.IN, "@groupIdList")
                parameters.Add("@groupIdList", query.GroupListUserHasAccessTo)
            End If

            queryOp.Start = query.DateStart
            queryOp.End = query.DateEnd
        End Sub

        ''' <summary>
        ''' Adds the Date, Time, User and Computer columns, splitting query.Table's DateOfRecord
        ''' into a date string and a time-of-day string.
        ''' </summary>
        Private Sub GetCommonFields(ByRef query As SimpleQueryOperation)
            query.Fields.AddField("strftime('%Y-%m-%d', " + query.Table + ".DateOfRecord)", "Date", FieldModifier.None)
            query.Fields.AddField("strftime('%H:%M:%S', " + query.Table + ".DateOfRecord)", "Time", FieldModifier.None)
            query.Fields.AddField("User", FieldModifier.None)
            query.Fields.AddField("Hostname", "Computer", FieldModifier.None)
        End Sub

        ''' <summary>
        ''' Returns "Table.CommonID", the column that every join in this class matches on. With no
        ''' As clause, the declared return type is Object.
        ''' </summary>
        Public Shared Function GetFullCommonIdQueryText(ByVal tableName As String)
            Return BuildTableAndFieldParamerter(tableName, "CommonID")
        End Function

        ''' <summary>
        ''' Example: ("ViolationLogs", "DateOfRecord") gives "ViolationLogs.DateOfRecord", while a
        ''' null or empty table name gives just "DateOfRecord", leaving the column unqualified.
        ''' </summary>
        Public Shared Function BuildTableAndFieldParamerter(ByVal tableName As String, ByVal field As String)
            If String.IsNullOrEmpty(tableName) Then
                Return field
            End If

            Return String.Format("{0}.{1}", tableName, field)
        End Function

        ''' <summary>
        ''' Wraps the qualified column, for example "DISTINCT(DistinctWebsite.ID)". It is used both
        ''' as a select field and as a query's DistinctParams.
        ''' </summary>
        Public Shared Function BuildFieldWithDistinct(ByVal tableName As String, ByVal fieldName As String) As String
            Return String.Format("DISTINCT({0})", BuildTableAndFieldParamerter(tableName, fieldName))
        End Function
    End Class

End Namespace
