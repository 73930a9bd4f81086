' Builds the data queries for a log viewer. Two methods assemble a SimpleQueryOperation over print
' or violation logs, joined to GroupToCommonId, with columns, filters and a parameter dictionary,
' and run it through ExecuteQueryWithLimit. Three more call stored procedures on WarehouseLogs
' that return distinct dates for users, computers or groups. In the builders the order is fixed:
' own conditions first, then AddCommonQueryParameters, then LinkParameters, and only then Params
' and BindingType, which names the result class.
Imports System.Threading.Tasks
Imports DataAccessLayer
Imports DataAccessLayer.Models.QueueObjects.QueryOperations
Imports DataAccessLayer.Queries.CommandBuilder.Conditions
Imports DataAccessLayer.Queries.CommandBuilder.Fields
Imports DorsaTra.DataAccess.DTO
Imports DorsaTra.DataAccess.DTO.QueryResults

Namespace DataAccess
Partial Public Class iLogQueryHighLevelAPI
    Inherits QueryHighLevelAPIBase

    Public Async Function GetPrintLogViewerData(Query As LogViewerQuery, limit As Integer) As Task(Of IEnumerable(Of Object))
        Dim b = New SimpleQueryOperation("PrintLogs")
        ' Joins on the common-id expressions of both tables, so only logs with a matching
        ' GroupToCommonId row are returned.
        b.Joining.AddJoining("GroupToCommonId", CStr(GetFullCommonIdQueryText("GroupToCommonId")), CStr(GetFullCommonIdQueryText("PrintLogs")))

        ' A log that matches several GroupToCommonId rows would otherwise appear once per match;
        ' DISTINCT on the ID keeps one row per log.
        b.Fields.AddField("DISTINCT(PrintLogs.ID)")
        GetCommonFields(b)
        b.Fields.AddField("DocumentTitle", "Document")
        b.Fields.AddField("Printer")
        b.Fields.AddField("Copies")
        b.Fields.AddField("Pages")

        Dim parameters As New Dictionary(Of String, Object)

        If Query.HasSearchTerm Then
            ' The condition name and the dictionary key must agree, DocumentTitle with
            ' @DocumentTitle. The term is passed unchanged, so LIKE matches only the wildcards it
            ' already holds.
            b.Conditions.AddParameter("DocumentTitle", EqualityOperator.Like)
            parameters.Add("@DocumentTitle", Query.SearchTerm)
        End If

        AddCommonQueryParameters(Query, b, parameters)

        ' Runs after AddCommonQueryParameters, so the shared conditions are linked together with
        ' this method's own.
        b.Conditions.LinkParameters()
        b.Params = parameters
        b.BindingType = GetType(PrintedDocumentResult)

        Dim results As IEnumerable(Of Object) = Await ExecuteQueryWithLimit(b, limit)

        Return results
    End Function

    Public Async Function GetViolationLogsData(Query As LogViewerQuery, limit As Integer) As Task(Of IEnumerable(Of Object))
        Dim b = New SimpleQueryOperation("ViolationLogs")
        b.Joining.AddJoining("GroupToCommonId", CStr(GetFullCommonIdQueryText("GroupToCommonId")), CStr(GetFullCommonIdQueryText("ViolationLogs")))

        b.Fields.AddField("DISTINCT(ViolationLogs.ID)")
        GetCommonFields(b)
        b.Fields.AddField("ViolationType", "Type")
        b.Fields.AddField("Reason")
        b.Fields.AddField("Severity")
        b.Fields.AddField("ViolationStatus", "Status")

        Dim parameters As New Dictionary(Of String, Object)

        If Query.HasSearchTerm Then
            b.Conditions.AddParameter("Reason", EqualityOperator.Like)
            parameters.Add("@Reason", Query.SearchTerm)
        End If

        ' -1 means no filter. With ExtraData1 = 2, a Severity = @Severity condition is added with
        ' the value 2, and with -1 it is skipped. AndAlso keeps CInt from running when
        ' HasExtraItem1 is false.
        If Query.HasExtraItem1 AndAlso CInt(Query.ExtraData1) <> -1 Then
            b.Conditions.AddParameter("Severity")
            parameters.Add("@Severity", CInt(Query.ExtraData1))
        End If

        If Query.HasExtraItem2 AndAlso CInt(Query.ExtraData2) <> -1 Then
            b.Conditions.AddParameter("ViolationStatus")
            parameters.Add("@ViolationStatus", CInt(Query.ExtraData2))
        End If

        If Query.HasExtraItem3 AndAlso CInt(Query.ExtraData3) <> -1 Then
            b.Conditions.AddParameter("ViolationType")
            parameters.Add("@ViolationType", CInt(Query.ExtraData3))
        End If

        AddCommonQueryParameters(Query, b, parameters)

        b.Conditions.LinkParameters()
        b.Params = parameters
        b.BindingType = GetType(ViolationResult)

        Dim results As IEnumerable(Of Object) = Await ExecuteQueryWithLimit(b, limit)

        Return results
    End Function

    Public Async Function GetAllDatesForUser(userId As String(), groups As List(Of Integer)) As Task(Of IEnumerable(Of Object))
        Dim b As ComplexQueryOperation
        ' The group procedure is chosen whenever groups is not Nothing, even for an empty list.
        ' Only Nothing selects the user-only procedure.
        If Not groups Is Nothing Then
            b = New ComplexQueryOperation("sp_GetAllDatesForUserForGroups")
            b.Params = New With {
                    .users = userId,
                    .groupid = groups
                }
        Else
            b = New ComplexQueryOperation("sp_GetAllDatesForUser")
            b.Params = New With {
                .users = userId
            }
        End If
        b.BindingType = GetType(DistinctDateResult)
        ' MinValue to MaxValue puts no date bound on the procedure's result.
        b.Start = DateTime.MinValue
        b.End = DateTime.MaxValue
        Dim results = Await WarehouseLogs.ExecuteStoredProcedureAsync(b)

        Return results
    End Function

    Public Async Function GetAllDates(userId As String(), groups As List(Of Integer)) As Task(Of IEnumerable(Of Object))
        Dim b As ComplexQueryOperation
        ' Same split as GetAllDatesForUser, but the userId array is sent as hostnames to the
        ' computer procedures.
        If Not groups Is Nothing Then
            b = New ComplexQueryOperation("sp_GetAllDatesForComputersForGroups")
            b.Params = New With {
                    .hostnames = userId,
                    .groupid = groups
                }
        Else
            b = New ComplexQueryOperation("sp_GetAllDatesForComputers")
            b.Params = New With {
                .hostnames = userId
            }
        End If

        b.BindingType = GetType(DistinctDateResult)
        b.Start = DateTime.MinValue
        b.End = DateTime.MaxValue
        Dim results = Await WarehouseLogs.ExecuteStoredProcedureAsync(b)

        Return results
    End Function

    Public Async Function GetAllDatesForSpecific(ids As Integer(), type As LogTree.ItemType) As Task(Of IEnumerable(Of Object))
        ' The ids are sent as @groups, and the range from MinValue to MaxValue puts no date bound on
        ' the result.
        Dim results = Await WarehouseLogs.ExecuteStoredProcedureAsync(New ComplexQueryOperation("sp_GetAllDatesForGroups") With {
            .Params = New With {
                .groups = ids
            },
            .BindingType = GetType(DistinctGroupDate),
            .Start = DateTime.MinValue,
            .End = DateTime.MaxValue})

        Return results
    End Function
End Class
End Namespace
