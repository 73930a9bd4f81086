' Builds and runs queries against the warehouse log tables for a log viewer search and for a
' per-user summary covering window, violation, application and website logs. Each method follows
' the same path: it creates a SimpleQueryOperation on one log table, joins GroupToCommonId through
' the common-id text, adds selected fields, fills a parameter dictionary and conditions, links the
' conditions, sets a binding type and then executes. Every condition is added before
' LinkParameters is called. The activity summary awaits the application and website queries one
' after the other and joins their results.
Namespace DataAccess
    Partial Public Class iLogQueryHighLevelAPI
        Inherits QueryHighLevelAPIBase

        ''' <summary>
        ''' Queries window caption events from the warehouse DB
        ''' </summary>
        Private Async Function RunWindowCapQuery(Query As DTO.LogViewerQuery, limit As Integer) As Task(Of IEnumerable(Of Object))
            ' Create simple query
            Dim schema As New DataAccessLayer.Models.QueueObjects.QueryOperations.SimpleQueryOperation("WindowLogs")

            ' Setup joins with common ID
            schema.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"), GetFullCommonIdQueryText("WindowLogs"))

            ' Grab the ID field and add the common fields to the query
            schema.Fields.AddField("DISTINCT(WindowLogs.ID)")
            ' The common fields are added after the distinct ID field, so ID stays the first
            ' selected column.
            GetCommonFields(schema)
            ' The optional second argument is the alias the column is returned under, so Hostname
            ' comes back as Computer and WindowCaption as Caption.
            schema.Fields.AddField("User")
            schema.Fields.AddField("Hostname", "Computer")
            schema.Fields.AddField("WindowCaption", "Caption")

            ' Keys in this dictionary carry an @ prefix and must match the names of the conditions
            ' added to the schema.
            Dim Params As New Dictionary(Of String, Object)

            ' Add WHERE clauses
            If Query.HasSearchTerm() Then
                ' The shared function doesn't yet support searching by window, so we have these few lines to add it
                schema.Conditions.AddParameter("WindowCaption", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.[Like])
                ' The search term is added unchanged under a key that pairs with the WindowCaption
                ' condition above. If the shared helper below also added "@WindowCaption",
                ' Dictionary.Add would throw on the duplicate key.
                Params.Add("@WindowCaption", Query.SearchTerm)
            End If
            ' The shared filters add their own conditions and values into this same schema and
            ' dictionary, after the caption condition.
            AddCommonQueryParameters(Query, schema, Params)

            ' Add the user-defined parameters to the schema
            schema.Conditions.LinkParameters()

            ' Add the parameters list
            schema.Params = Params

            ' Set the binding type
            schema.BindingType = GetType(DTO.QueryResults.WindowCapResult)

            ' Only this query caps its row count with the limit. The summary methods below call
            ' WarehouseLogs.ExecuteQueryAsync directly and return every matching row.
            Return Await ExecuteQueryWithLimit(schema, limit)
        End Function

        ''' <summary>
        ''' Retrieves a list of window capture events
        ''' </summary>
        Private Async Function RunUserSummaryWindowsQuery(
            filterBy As String,
            user As String,
            computer As String,
            windowCaption As String,
            app As String,
            ByVal group As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            ' Config query
            Dim query As New DataAccessLayer.Models.QueueObjects.QueryOperations.SimpleQueryOperation("WindowLogs")

            ' Need label params twice, so save instead of calling again
            Dim dateParam = BuildTableAndFieldParamerter("WindowLogs", "DateOfRecord")

            ' The join can yield one row per matching group entry. Because only WindowLogs columns
            ' are selected and the select is distinct on ID, those repeated rows collapse into
            ' one.
            query.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"), GetFullCommonIdQueryText("WindowLogs"))

            ' Add selected columns
            query.Fields.AddField(BuildFieldWithDistinct("WindowLogs", "ID"))
            ' The SQLite strftime pattern keeps only the time of day. A record stamped at 14:05:09
            ' gives "14:05:09" whatever its date, so rows from different days can show the same
            ' time.
            query.Fields.AddField("strftime('%H:%M:%S', " + dateParam + ")", "TimeOfLog")
            query.Fields.AddField("WindowCaption")

            ' Add output fields
            query.Outputs.AddField("ID")
            ' Outputs name the alias TimeOfLog rather than the strftime expression, so renaming an
            ' alias in Fields means renaming it here too.
            query.Outputs.AddField("TimeOfLog")
            query.Outputs.AddField("WindowCaption")

            ' Setup standard User FullText search condition
            Dim parameters = New Dictionary(Of String, Object)
            ' A fixed Status condition is added first, with the value 1, so only rows whose Status
            ' equals 1 are returned.
            query.Conditions.AddParameter("Status", DataAccessLayer.Queries.CommandBuilder.Conditions.EqualityOperator.Equals)
            parameters.Add("@Status", 1)
            ' The user, computer and group filters are added after Status into the same condition
            ' list and dictionary, so all of them are joined by LinkParameters.
            AddCommonUserQueryParameters(filterBy, user, computer, query, parameters, group)

            ' Add query parameters
            query.Params = parameters

            ' Link the parameters with ANDs
            query.Conditions.LinkParameters()

            ' Set binding type
            query.BindingType = GetType(DTO.QueryResults.UserWindowLogResult)

            ' Run query
            Dim results = Await WarehouseLogs.ExecuteQueryAsync(query)
            ' The awaited rows are returned as they are, without a row limit, bound to
            ' UserWindowLogResult.
            Return results
        End Function

        ''' <summary>
        ''' Gets a list of violation summary events
        ''' </summary>
        Private Async Function GetUserSummaryViolations(
            filterBy As String,
            user As String,
            computer As String,
            ByVal group As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            ' The date label is used only once here, inside the strftime field.
            Dim timeString = BuildTableAndFieldParamerter("ViolationLogs", "DateOfRecord")
            Dim queryOp As New DataAccessLayer.Models.QueueObjects.QueryOperations.SimpleQueryOperation("ViolationLogs")
            queryOp.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"), GetFullCommonIdQueryText("ViolationLogs"))
            queryOp.Fields.AddField(BuildFieldWithDistinct("ViolationLogs", "ID"))
            queryOp.Fields.AddField("strftime('%H:%M:%S', " + timeString + ")", "TimeOfLog")
            ' Several columns are renamed here. Hostname becomes ComputerName, User becomes
            ' Username and ScreenshotHash becomes ScreenshotMD5, and the outputs below refer to
            ' those aliases.
            queryOp.Fields.AddField("Hostname", "ComputerName")
            queryOp.Fields.AddField("User", "Username")
            queryOp.Fields.AddField("ViolationType", "VioType")
            queryOp.Fields.AddField("Reason")
            queryOp.Fields.AddField("ScreenshotLocation")
            queryOp.Fields.AddField("Severity")
            queryOp.Fields.AddField("Notes")
            queryOp.Fields.AddField("ViolationStatus", "VioStatus")
            queryOp.Fields.AddField("VideoLocation")
            queryOp.Fields.AddField("Trigger")
            queryOp.Fields.AddField("PolicyName")
            queryOp.Fields.AddField("Definition")
            queryOp.Fields.AddField("ScreenshotHash", "ScreenshotMD5")

            ' Add outputs
            queryOp.Outputs.AddField("ID")
            ' There are fifteen outputs, one for each selected field in the same order, each named
            ' by its alias or, where there is none, by its column name.
            queryOp.Outputs.AddField("TimeOfLog")
            queryOp.Outputs.AddField("ComputerName")
            queryOp.Outputs.AddField("Username")
            queryOp.Outputs.AddField("VioType")
            queryOp.Outputs.AddField("Reason")
            queryOp.Outputs.AddField("ScreenshotLocation")
            queryOp.Outputs.AddField("Severity")
            queryOp.Outputs.AddField("Notes")
            queryOp.Outputs.AddField("VioStatus")
            queryOp.Outputs.AddField("VideoLocation")
            queryOp.Outputs.AddField("Trigger")
            queryOp.Outputs.AddField("PolicyName")
            queryOp.Outputs.AddField("Definition")
            queryOp.Outputs.AddField("ScreenshotMD5")

            ' Setup parameters
            Dim parameters = New Dictionary(Of String, Object)

            ' Add user based filters
            AddCommonUserQueryParameters(filterBy, user, computer, queryOp, parameters, group)
            ' Unlike the window query, no fixed Status condition is added, so violations of any
            ' status pass as long as they match the user-based filters.
            queryOp.Params = parameters
            queryOp.Conditions.LinkParameters()
            queryOp.BindingType = GetType(DTO.QueryResults.ViolationSummaryResult)

            ' Query results
            Return Await WarehouseLogs.ExecuteQueryAsync(queryOp)
        End Function

        ''' <summary>
        ''' Gets a list of application summary events
        ''' </summary>
        Private Async Function GetUserSummaryApp(
            filterBy As String,
            user As String,
            computer As String,
            ByVal group As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            ' The date label feeds only the TimeOfLog expression. The application query returns
            ' just ID, TimeOfLog and Path.
            Dim dateLabel = BuildTableAndFieldParamerter("ApplicationLogs", "DateOfRecord")
            Dim queryOp As New DataAccessLayer.Models.QueueObjects.QueryOperations.SimpleQueryOperation("ApplicationLogs")
            queryOp.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"), GetFullCommonIdQueryText("ApplicationLogs"))
            queryOp.Fields.AddField(BuildFieldWithDistinct("ApplicationLogs", "ID"))
            queryOp.Fields.AddField("strftime('%H:%M:%S', " + dateLabel + ")", "TimeOfLog")
            queryOp.Fields.AddField("Path")

            ' Add outputs
            queryOp.Outputs.AddField("ID")
            queryOp.Outputs.AddField("TimeOfLog")
            queryOp.Outputs.AddField("Path")

            ' Add user based filters
            Dim parameters = New Dictionary(Of String, Object)
            ' The application and website queries both use this same filter helper, so their rows
            ' match identical criteria before the activity summary joins them.
            AddCommonUserQueryParameters(filterBy, user, computer, queryOp, parameters, group)
            queryOp.Params = parameters
            queryOp.Conditions.LinkParameters()
            queryOp.BindingType = GetType(DTO.QueryResults.UserApplicationLogResult)

            Return Await WarehouseLogs.ExecuteQueryAsync(queryOp)
        End Function

        ''' <summary>
        ''' Gets a list of user website summary events
        ''' </summary>
        Private Async Function GetUserSummaryWebsite(
            filterBy As String,
            user As String,
            computer As String,
            ByVal group As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            ' The website query mirrors the application query but selects URL in place of Path and
            ' binds to UserWebsiteLog.
            Dim dateParam = BuildTableAndFieldParamerter("WebsiteLogs", "DateOfRecord")
            Dim queryOp As New DataAccessLayer.Models.QueueObjects.QueryOperations.SimpleQueryOperation("WebsiteLogs")
            queryOp.Joining.AddJoining("GroupToCommonId", GetFullCommonIdQueryText("GroupToCommonId"), GetFullCommonIdQueryText("WebsiteLogs"))
            queryOp.Fields.AddField(BuildFieldWithDistinct("WebsiteLogs", "ID"))
            queryOp.Fields.AddField("strftime('%H:%M:%S', " + dateParam + ")", "TimeOfLog")
            queryOp.Fields.AddField("URL")

            ' Add outputs
            queryOp.Outputs.AddField("ID")
            queryOp.Outputs.AddField("TimeOfLog")
            queryOp.Outputs.AddField("URL")

            ' Add user based filters
            Dim parameters = New Dictionary(Of String, Object)
            AddCommonUserQueryParameters(filterBy, user, computer, queryOp, parameters, group)
            queryOp.Params = parameters
            queryOp.Conditions.LinkParameters()
            ' Each row is bound to UserWebsiteLog. Because the method returns IEnumerable(Of
            ' Object), the application and website results can be joined even though their rows
            ' have different types.
            queryOp.BindingType = GetType(DTO.QueryResults.UserWebsiteLog)

            Return Await WarehouseLogs.ExecuteQueryAsync(queryOp)
        End Function

        ''' <summary>
        ''' Gets the log data for the user all activity tab
        ''' </summary>
        Private Async Function GetUserActivitySummary(
            filterBy As String,
            user As String,
            computer As String,
            windowCaption As String,
            app As String,
            ByVal group As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            'Gets application results 
            Dim queryResults As IEnumerable(Of Object) = Await GetUserSummaryApp(filterBy, user, computer, group)
            'Gets website results
            Dim websiteResults As IEnumerable(Of Object) = Await GetUserSummaryWebsite(filterBy, user, computer, group)
            ' Concat places all application rows first, followed by all website rows. The two sets
            ' are not merged by TimeOfLog, and the elements keep their separate result types.
            queryResults = queryResults.Concat(websiteResults)
            Return queryResults
        End Function
    End Class
End Namespace
