' Exposes asynchronous read methods over the version-2 log store as part of a partial class built
' on QueryHighLevelAPIBase, and nearly all of them return rows as IEnumerable(Of Object). Most of
' them hand a lambda to RunLog2QueryAsync or RunLog2PagedQueryAsync. The lambda either calls a
' method on the query object it receives as x, or builds a filter chain on iLogVersion2.log from
' column selectors and helpers such as whereEquals, startsWith and paging. The log-viewer methods
' instead pass a LogViewerQuery together with the filters it converts to. The date lookups
' delegate to the dateQuery member, and the two summary methods delegate to RunQueryableAsync
' keyed only by their DTO type.
Imports System.Runtime.CompilerServices
Imports ApplicationDataDLL.DataAccess.Infrastructure
Imports ApplicationDataDLL.DataAccess.Models
Imports DataAccessLayer
Imports Definitions
Imports DorsaTra.DataAccess.DTO
Imports DorsaTra.DataAccess.Monitoring.Drivers
Imports DorsaTra.DataAccess.QueryHighLevel
Imports DorsaTra.DataAccess.QueryHighLevel.Sql
Imports DorsaTra.DataAccess.Schema.BaseTable
Imports DorsaTra.DataAccess.Schema.Columns
Imports DorsaTra.DataAccess.Schema.iLog2
Imports DorsaTra.DataAccess.Source
Imports DorsaTra.Framework
Imports Newtonsoft.Json
Imports Utilities
Imports IiLog2Query = DorsaTra.DataAccess.QueryHighLevel.Sql.IiLog2Query

Namespace DataAccess
    Partial Public Class iLogQueryHighLevelAPI
        Inherits QueryHighLevelAPIBase

        ''' <summary>
        ''' Each of the six log-viewer methods passes the same LogViewerQuery twice, once whole and
        ''' once as the filters from query.ConvertToFilters. Only the row type differs: here it is
        ''' window captions. The limit is forwarded unchanged and defaults to 0.
        ''' </summary>
        Public Async Function GetWindowCaptionDataAsync(query As LogViewerQuery, Optional limit As Integer = 0) As Task(Of IEnumerable(Of Object))

            Return Await RunLog2PagedQueryAsync(Of WindowsCaptionLog)(query, query.ConvertToFilters, limit)

        End Function
        ''' <summary>
        ''' Same paged route as the caption query, with the rows typed as WebsiteLog.
        ''' </summary>
        Public Async Function GetWebsiteDataAsync(query As LogViewerQuery, Optional limit As Integer = 0) As Task(Of IEnumerable(Of Object))

            Return Await RunLog2PagedQueryAsync(Of WebsiteLog)(query, query.ConvertToFilters, limit)

        End Function
        Public Async Function GetApplicationDataAsync(query As LogViewerQuery, Optional limit As Integer = 0) As Task(Of IEnumerable(Of Object))

            Return Await RunLog2PagedQueryAsync(Of ApplicationsLog)(query, query.ConvertToFilters, limit)

        End Function
        ''' <summary>
        ''' Same paged route, with the rows typed as DeletedFilesLog.
        ''' </summary>
        Public Async Function GetDeletedFileDataAsync(query As LogViewerQuery, Optional limit As Integer = 0) As Task(Of IEnumerable(Of Object))

            Return Await RunLog2PagedQueryAsync(Of DeletedFilesLog)(query, query.ConvertToFilters, limit)

        End Function

        Public Async Function GetPrintedDocumentDataAsync(query As LogViewerQuery, Optional limit As Integer = 0) As Task(Of IEnumerable(Of Object))

            Return Await RunLog2PagedQueryAsync(Of PrintLog)(query, query.ConvertToFilters, limit)

        End Function
        ''' <summary>
        ''' Same paged route, with the rows typed as ViolationLog.
        ''' </summary>
        Public Async Function GetViolationDataAsync(query As LogViewerQuery, Optional limit As Integer = 0) As Task(Of IEnumerable(Of Object))

            Return Await RunLog2PagedQueryAsync(Of ViolationLog)(query, query.ConvertToFilters, limit)

        End Function

        ''' <summary>
        ''' Unlike most methods here, the two date lookups go to dateQuery and not to
        ''' RunLog2QueryAsync.
        ''' </summary>
        Public Async Function GetAllDatesForUsersDataAsync(usernames As String(), groupIdList As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            Return Await dateQuery.GetAllDatesForUsersDataAsync(usernames, groupIdList)

        End Function
        ''' <summary>
        ''' ParamArray lets callers list the group ids inline, for example
        ''' GetAllDatesForGroupsAsync(3, 7), or pass an array.
        ''' </summary>
        Public Async Function GetAllDatesForGroupsAsync(ParamArray groupIds As Integer()) As Task(Of IEnumerable(Of Object))
            Return Await dateQuery.GetDatesForGroupIdsAsync(groupIds)
        End Function
        Public Async Function GetAllDatesForComputersDataAsync(computers As String(), groupIdList As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            ' The lambda ignores param and captures the computers and groupIdList arguments
            ' directly.
            Return Await RunLog2QueryAsync(Of String)(Function(x, param) x.GetDistinctDatesForClientIds(computers, groupIdList))

        End Function
        Public Async Function GetAllDatesDataByGroupAsync(groupIdList As List(Of Integer), Optional ignoreCache As Boolean = False) As Task(Of IEnumerable(Of Object))
            ' Here groupIdList is given to RunLog2QueryAsync as the parameter argument, and the
            ' lambda uses it through param instead of capturing it. Only ignoreCache is captured.
            Return Await RunLog2QueryAsync(Of String)(Function(x, param) x.GetDateStringsForGroupId(param, ignoreCache), groupIdList)

        End Function
        ''' <summary>
        ''' The rows are typed as Object rather than String.
        ''' </summary>
        Public Async Function GetAllCaptureVideoFilenames() As Task(Of IEnumerable(Of Object))
            Return Await RunLog2QueryAsync(Of Object)(Function(x, param) x.GetCaptureVideoFilenames())

        End Function
        Public Async Function GetAllUsernamesForAllDatesDataForGroupsAsync(groupIdList As List(Of Integer), Optional ignoreCache As Boolean = False) As Task(Of IEnumerable(Of Object))

            Return Await RunLog2QueryAsync(Of String)(Function(x, param) x.GetAllUsernamesForAllDatesDataForGroups(groupIdList, ignoreCache))

        End Function
        Public Async Function GetAllComputersForAllDatesDataForGroupsAsync(groupIdList As List(Of Integer), Optional ignoreCache As Boolean = False) As Task(Of IEnumerable(Of Object))

            Return Await RunLog2QueryAsync(Of String)(Function(x, param) x.GetAllComputersForAllDatesDataForGroups(groupIdList, ignoreCache))

        End Function
        ''' <summary>
        ''' Uses the GetDistinctUsers overload without a param argument. The computer-and-date
        ''' variant below calls the overload that takes param first.
        ''' </summary>
        Public Async Function GetAllUsersForDateAsync(dateRequired As String, groupIdList As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            Return Await RunLog2QueryAsync(Of String)(Function(x, param) x.GetDistinctUsers(dateRequired, groupIdList))

        End Function
        ''' <summary>
        ''' Uses the GetDistinctComputers overload without a param argument. The user-and-date
        ''' variant below calls the overload that takes param first.
        ''' </summary>
        Public Async Function GetAllComputersForDateAsync(dateRequired As String, groupIdList As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            Return Await RunLog2QueryAsync(Of String)(Function(x, param) x.GetDistinctComputers(dateRequired, groupIdList))

        End Function
        Public Async Function GetAllComputersForUserAndDateAsync(username As String, dateRequired As String, groupIdList As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            Return Await RunLog2QueryAsync(Of String)(Function(x, param) x.GetDistinctComputers(param, username, dateRequired, groupIdList))

        End Function
        Public Async Function GetAllUsersForComputerAndDateAsync(computer As String, dateRequired As String, groupIdList As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            Return Await RunLog2QueryAsync(Of String)(Function(x, param) x.GetDistinctUsers(param, computer, dateRequired, groupIdList))

        End Function
        ''' <summary>
        ''' Only the ViolationSummaryLog type argument separates this from the print summary. Both
        ''' forward the raw parameter value and the group list.
        ''' </summary>
        Public Async Function GetViolationSummaryDataAsync(parameterValue As String, groupIdList As List(Of Integer)) As Task(Of IEnumerable(Of Object))

            Return Await RunQueryableAsync(Of ViolationSummaryLog)(parameterValue, groupIdList)

        End Function
        Public Async Function GetPrintSummaryDataAsync(parameterValue As String, groupIdList As List(Of Integer)) As Task(Of IEnumerable(Of Object))

            Return Await RunQueryableAsync(Of PrintSummaryLog)(parameterValue, groupIdList)

        End Function
        Public Async Function GetUserWindowLogsAsync(dateOfLog As String, username As String, computer As String, groupIdList As List(Of Integer)) As Task(Of IEnumerable(Of Object))

            ' The four filter values go in as an Object array, and the lambda passes whatever
            ' arrives as param straight to log.Where.
            Return Await RunLog2QueryAsync(Of WindowsCaptionLog)(Function(x, param) iLogVersion2.log.Where(param).ToList(), {dateOfLog, username, computer, groupIdList})

        End Function
        Public Async Function GetUserViolationLogsAsync(dateOfLog As String, username As String, computer As String,
                                                        Optional groupIdList As List(Of Integer) = Nothing) As Task(Of IEnumerable(Of Object))

            ' The lambda-free route: the filters are built from a GenericParameters object. Only
            ' the first group id is used. When the list is Nothing, GroupId is left as Nothing. An
            ' empty list cannot be passed, because indexing element 0 of an empty List throws.
            Dim param = New GenericParameters With {
                .DateOfLog = dateOfLog,
                .Username = username,
                .ClientId = computer,
                .GroupId = If(groupIdList Is Nothing, CType(Nothing, Integer?), groupIdList(0))
            }

            ' ConvertToFilters is called through the IiLog2Query alias, so it turns this
            ' GenericParameters into filters without needing a LogViewerQuery.
            Dim result = Await RunLog2PagedQueryAsync(Of ViolationLog)(param, IiLog2Query.ConvertToFilters(param))
            Return result
        End Function
        Public Async Function GetUserApplicationLogsAsync(dateOfLog As String, username As String, computer As String, groupIdList As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            ' Delegates to GetApplications on the query object, passing param first and then the
            ' four captured arguments.
            Dim result = Await RunLog2QueryAsync(Of ApplicationsLog)(Function(x, param) x.GetApplications(param, username, computer, dateOfLog, groupIdList))
            Return result
        End Function
        Public Async Function GetUserWebsiteLogsAsync(dateOfLog As String, username As String, computer As String, groupIdList As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            ' A row is kept only when it is not a window caption, its Site starts with
            ' constants.Http, its Status equals 700, and it matches the user, date, computer and
            ' groups.
            Return Await RunLog2QueryAsync(Of WebsiteLog)(Function(x, param) iLogVersion2.log.Where(
                                                         column.NonWindowsCaption,
                                                         startsWith(column.Site, constants.Http),
                                                         whereEquals(column.Username, username),
                                                         whereEquals(column.DateOfLog, dateOfLog),
                                                         whereEquals(column.ClientId, computer),
                                                         whereEquals(column.GroupId, groupIdList),
                                                         where(column.Status, 700)
                                                        ).ToList())
        End Function
        Public Async Function GetUserPrintLogsAsync(dateOfLog As String, username As String, computer As String, groupIdList As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            ' The print filename filter reads PrintFilename from the param object that the lambda
            ' receives, while user, computer, date and groups come from the method arguments.
            Return Await RunLog2QueryAsync(Of PrintLog)(Function(x, param) iLogVersion2.log.Where(
                                                        whereEquals(column.PrintFilename, param.PrintFilename),
                                                        whereEquals(column.Username, username),
                                                        whereEquals(column.ClientId, computer),
                                                        whereEquals(column.DateOfLog, dateOfLog),
                                                        whereEquals(column.GroupId, groupIdList)
                                                        ))

        End Function
        Public Async Function GetUserDeletedLogsAsync(dateOfLog As String, username As String, computer As String, groupIdList As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            ' Same shape as the print query, but the file name comes from param.DeletedFileName
            ' and the rows are typed as Dto.DeletedFilesLog.
            Return Await RunLog2QueryAsync(Of Dto.DeletedFilesLog)(Function(x, param) iLogVersion2.log.Where(
                                                                   whereEquals(column.FileName, param.DeletedFileName),
                                                                   whereEquals(column.Username, username),
                                                                   whereEquals(column.DateOfLog, dateOfLog),
                                                                   whereEquals(column.ClientId, computer),
                                                                   whereEquals(column.GroupId, groupIdList)
                                                                   ))

        End Function
        ''' <summary>
        ''' Runs three queries one after another for a single user, computer and date. The rows are
        ''' appended in a fixed order: window captions, then applications, then print jobs. Website,
        ''' violation and deleted-file rows are not included.
        ''' </summary>
        Public Async Function GetAllUserDataForDateAsync(dateOfLog As String, username As String, computer As String, groupIdList As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            Dim allData = New List(Of IDto)

            Dim result = Await RunLog2QueryAsync(Of WindowsCaptionLog)(Function(x, param) iLogVersion2.log.Where(
                                                                   column.WindowCaption,
                                                                   whereEquals(column.Username, username),
                                                                   whereEquals(column.DateOfLog, dateOfLog),
                                                                   whereEquals(column.ClientId, computer),
                                                                   whereEquals(column.GroupId, groupIdList)
                                                                   ))
            ' The first result is cast to IDto so it can be appended to the List(Of IDto) that
            ' collects all three result sets.
            allData.AddRange(result.Cast(Of IDto))

            ' Besides the common filters, this query matches ApplicationName against
            ' param.ApplicationName using ApplicationNameValue.
            result = Await RunLog2QueryAsync(Of ApplicationsLog)(Function(x, param) iLogVersion2.log.Where(
                                                                   column.Applications,
                                                                   whereEquals(column.ApplicationName, param.ApplicationName, ApplicationNameValue),
                                                                   whereEquals(column.Username, username),
                                                                   whereEquals(column.DateOfLog, dateOfLog),
                                                                   whereEquals(column.ClientId, computer),
                                                                   whereEquals(column.GroupId, groupIdList)
                                                                   ))
            allData.AddRange(result)

            ' The result variable is reused, so each AddRange must run before the next query
            ' overwrites it.
            result = Await RunLog2QueryAsync(Of PrintLog)(Function(x, param) iLogVersion2.log.Where(
                                                                    column.Printing,
                                                                   whereEquals(column.Username, username),
                                                                   whereEquals(column.DateOfLog, dateOfLog),
                                                                   whereEquals(column.ClientId, computer),
                                                                   whereEquals(column.GroupId, groupIdList)
                                                                   ))
            allData.AddRange(result)
            Return allData
        End Function
        ''' <summary>
        ''' Despite the name, only window-caption rows for one group and date are collected into
        ''' allData.
        ''' </summary>
        Public Async Function GetAllGroupDataForDateAsync(groupId As Integer, dateOfLog As String, limit As Integer) As Task(Of IEnumerable(Of Object))
            Dim allData = New List(Of IDto)

            ' This overload takes a three-argument lambda, and the third argument is unused. The
            ' offset given to skip is read from param.Limit, and the method's limit is passed as
            ' the final argument.
            Dim result = Await RunLog2PagedQueryAsync(Of WindowsCaptionLog)(Function(x, param, l) iLogVersion2.log.Where(
                                                                   column.WindowCaption,
                                                                   whereEquals(column.DateOfLog, dateOfLog),
                                                                   whereEquals(column.GroupId, groupId)
                                                                   ).skip(param.Limit), limit)
            allData.AddRange(result)

            Return allData
        End Function

        ''' <summary>
        ''' Returns violations for one user session. The rows are grouped by application name and
        ''' risk level, joined with " - ". The session columns are gathered, and Reason is combined
        ''' through column.Concatenation. Page 1 is requested with limit as the second paging
        ''' argument.
        ''' </summary>
        Public Async Function GetUserSessionViolationSummary(dateOfLog As String, username As String, computer As String, groupIdList As List(Of Integer), limit As Integer) As Task(Of IEnumerable(Of Object))
            Return Await RunLog2QueryAsync(Of ViolationLog)(Function(x, param) iLogVersion2.log.Where(
                                               column.Violations,
                                               whereEquals(column.Username, username),
                                               whereEquals(column.DateOfLog, dateOfLog),
                                               whereEquals(column.ClientId, computer),
                                               whereEquals(column.GroupId, groupIdList),
                                               paging(1, limit),
                                               gatherBy(cols(column.DateTime, column.Username, column.ClientId, column.GroupId, column.ScreenIpAddr, column.ActiveWindow, column.ActiveWinHandle), column.Concatenation, column.Reason),
                                               groupBy(column.AppName, " - ", column.RiskLevel)
                                               ))
        End Function

        ''' <summary>
        ''' Runs synchronously, unlike the rest of the class. Each table becomes a TableDefinition
        ''' with its name and column names, and ToList builds the whole list before returning.
        ''' </summary>
        Public Function GetiLog2DatabaseSchema() As IEnumerable(Of TableDefinition)
            Return iLogVersion2.GetSchema().Tables.Values.Select(Function(table) New TableDefinition With {.TableName = table.Name, .Columns = table.Columns.Select(Function(x) x.Name)}).ToList()

        End Function

        ''' <summary>
        ''' This is the only method here typed as IEnumerable(Of String).
        ''' </summary>
        Public Async Function GetDistinctPrintersAsync() As Task(Of IEnumerable(Of String))
            Return Await RunLog2QueryAsync(Of String)(Function(x, param) x.GetDistinctPrinters())
        End Function

        ''' <summary>
        ''' This calls Util.RunLog2QueryAsync instead of the unqualified helper, and it is the only
        ''' method that passes an Async lambda, awaiting GetSecurityDtosAsync inside it.
        ''' </summary>
        Public Async Function GetSecurityLogsAsync() As Task(Of IEnumerable(Of Object))
            Return Await Util.RunLog2QueryAsync(Of Object)(Async Function(x, param)
                                                               Return Await x.GetSecurityDtosAsync
                                                           End Function)
        End Function

        Public Async Function GetViolationCountAsync(requiredDate As DateTime, groupIdList As List(Of Integer)) As Task(Of IEnumerable(Of Object))
            ' The date and group list travel in a GenericParameters object, and the lambda reads
            ' them back as passedParams.
            Dim param = New GenericParameters With {
                                            .DateTimeRequired = requiredDate,
                                            .GroupIdList = groupIdList
                                        }

            ' "HH" is the 24-hour clock, so 2:05:09 pm is written as "14:05:09". The month is a
            ' number and the culture invariant, so the text sorts in date order for the
            ' on-or-after comparison. The stored DateTime strings must use the same layout.
            Dim result = Await RunLog2QueryAsync(Of ViolationCountDto)(
                Function(iLogHistoryApi, passedParams) iLogVersion2.log.Where(column.DateTime, whereValueOnOrAfter(passedParams.DateTimeRequired.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)), column.GroupId, whereEquals(passedParams.GroupIdList), column.OtherData, column.Pattern) _
                                .GroupBy(column.Pattern).Select(Of ViolationCountDto)(column.Pattern, count(), column.Pattern) _
                                .execute() _
                                .ToList() _
             )


            ' Each ViolationCountDto is built from one Pattern group: the pattern, the count of
            ' its rows, and the pattern again. This covers violations on or after requiredDate
            ' within the listed groups.
            Return result
        End Function

        ''' <summary>
        ''' The group and date are packed into GenericParameters, and the lambda reads them back
        ''' through param.GroupId and param.DateOfLog.
        ''' </summary>
        Public Async Function GetGroupWindowLogsAsync(groupId As Integer, dateOfLog As String) As Task(Of IEnumerable(Of Object))
            Return Await RunLog2QueryAsync(Of WindowsCaptionLog)(Function(x, param) x.GetWindowCaptionDataForGroup(param.GroupId, param.DateOfLog), New GenericParameters With {.GroupId = groupId, .DateOfLog = dateOfLog})
        End Function

        ''' <summary>
        ''' The optional toDateOfLog is forwarded unchanged as ToDate, and dateOfLog becomes
        ''' FromDate. The lambda then passes GroupId, FromDate and ToDate to GetGroupViolationData.
        ''' </summary>
        Public Async Function GetGroupViolationLogsAsync(groupId As Integer, dateOfLog As String, Optional toDateOfLog As String = "") As Task(Of IEnumerable(Of Object))
            Return Await RunLog2QueryAsync(Of ViolationDto)(
                Function(x, param) x.GetGroupViolationData(param.GroupId, param.FromDate, param.ToDate),
                New GenericParameters With {.GroupId = groupId, .FromDate = dateOfLog, .ToDate = toDateOfLog})
        End Function
    End Class
End Namespace
