Imports DataAccessLayer.Models.QueueObjects.QueryOperations

Namespace DataAccess
    Partial Public Class iLogQueryHighLevelAPI
        Inherits QueryHighLevelAPIBase

        ''' <summary>
        ''' Runs a built select over every datasource that holds the query's date range.
        ''' </summary>
        Private Async Function ExecuteSelectAsync(query As SimpleQueryOperation) As Task(Of IEnumerable(Of Object))
            Return Await WarehouseLogs.ExecuteQueryAsync(query)
        End Function

        Private Function GetBaseApplicationLogsQuery() As SimpleQueryOperation
            Return GetBaseLogsQuery("ApplicationLogs")
        End Function

        Private Function GetBaseWebsiteLogsQuery() As SimpleQueryOperation
            Return GetBaseLogsQuery("WebsiteLogs")
        End Function

        Private Function GetBasePrintLogsQuery() As SimpleQueryOperation
            Return GetBaseLogsQuery("PrintLogs")
        End Function

        Private Function GetBaseFileAndFoldersLogsQuery() As SimpleQueryOperation
            Return GetBaseLogsQuery("FileAndFolderLogs")
        End Function

        ''' <summary>
        ''' A select on one log table over all dates; the caller adds its DISTINCT field first, then joins and conditions.
        ''' </summary>
        Private Function GetBaseLogsQuery(table As String) As SimpleQueryOperation
            Return New SimpleQueryOperation(table) With {.Start = Date.MinValue, .End = Date.MaxValue}
        End Function
    End Class
End Namespace
