' Builds the named parameter dictionaries and table names that a logging repository uses to write
' client log records. GetParametersForLogType combines the fields every log carries (host, user,
' record timestamp and common ID) with the fields specific to the record's LogType.
' GetTableNameFromLogType picks the table for that same type. The other two builders stamp the
' current local time, one for a common-fields row and one for a link between a group and a common
' ID.
Imports ApplicationDataDLL
Imports DorsaTra.DataAccess.DTO

Namespace DataAccess.Mappings
Module LoggingParameters

    ''' <summary> 
    ''' Returns a dictionary of parameters to be passed to the LoggingRepository in order 
    ''' to add common and specific data to the database. 
    ''' </summary> 
    ''' <param name="internal">The Log Object received from the DataCollection</param> 
    ''' <returns>List of Subsystem-specific params</returns> 
    Public Function GetParametersForLogType(ByVal internal As ClientLog) As Dictionary(Of String, Object)

        Dim parameters As New Dictionary(Of String, Object)

        parameters.Add("Hostname", internal.LogData.ComputerName)
        parameters.Add("User", internal.Username)

        ' Built the datetime. ClientLog does not seem to hold a date time object in the .Date property 
        ' Needs to be built from the strings noted 

        Dim dtDate As DateTime

        If internal.TodaysDate Is Nothing OrElse
            String.IsNullOrWhiteSpace(internal.TodaysDate) Then
            ' Both branches join a date string and the time stamp with a space and parse the
            ' result under the current culture; text that does not parse throws FormatException
            ' out of this function.
            dtDate = DateTime.Parse($"{internal.LogData.OfflineLogDate} {internal.LogData.DateTimeStamp}")
        Else
            dtDate = DateTime.Parse($"{internal.TodaysDate} {internal.LogData.DateTimeStamp}")
        End If

        parameters.Add("DateOfRecord", dtDate)

        parameters.Add("CommonID", internal.CommonLogId)

        ' Only the types listed below add specific fields; any other LogType returns just the four
        ' common entries: Hostname, User, DateOfRecord and CommonID.
        Select Case internal.LogData.LogType
            ' Application and delete logs share the Path key, filled from the executable path or
            ' from the deleted file name.
            Case LogType.ApplicationLog, LogType.DeleteLog
                If internal.LogData.LogType = LogType.ApplicationLog Then
                    parameters.Add("Path", internal.LogData.PathNameOfExe)
                Else
                    parameters.Add("Path", internal.LogData.DeletedFileName)
                End If

            ' Violation logs add eleven keys, including the screenshot MD5 under ScreenshotHash
            ' and the block item description under Definition.
            Case LogType.ViolationLog
                parameters.Add("ViolationType", internal.LogData.ViolationType)
                parameters.Add("Reason", internal.LogData.ViolationReason)
                parameters.Add("ScreenshotLocation", internal.LogData.ViolationScreenShotlocation)
                parameters.Add("VideoLocation", internal.LogData.ViolationRecordingLocation)
                parameters.Add("Severity", internal.LogData.ViolationSeverityLevel)
                parameters.Add("Notes", internal.LogData.ViolationNotes)
                parameters.Add("ViolationStatus", internal.LogData.ViolationStatus)
                parameters.Add("Trigger", internal.LogData.ViolationTrigger)
                parameters.Add("PolicyName", internal.LogData.ViolationPolicyName)
                parameters.Add("Definition", internal.LogData.BlockItemDescription)
                parameters.Add("ScreenshotHash", internal.LogData.ViolationScreenShotMD5)

            Case LogType.WebsiteLog
                parameters.Add("URL", internal.LogData.WebsiteURL)

            Case LogType.WindowLog
                parameters.Add("WindowCaption", internal.LogData.WindowCaption)

                ' Status is stored as an integer: 1 only when OpenedClosed equals "OPEN",
                ' otherwise 0. A Nothing value compares as an empty string, so it also gives 0.
                parameters.Add("Status", If(internal.LogData.OpenedClosed = "OPEN", 1, 0))

            Case LogType.PrintLog
                parameters.Add("DocumentTitle", internal.LogData.DocumentTitle)
                parameters.Add("Printer", internal.LogData.PrinterName)
                parameters.Add("ColourMono", internal.LogData.PrintoutColour)
                parameters.Add("Copies", internal.LogData.PrintoutCopies)
                parameters.Add("Pages", internal.LogData.PrintoutPages)

        End Select

        Return parameters

    End Function

    ''' <summary>
    ''' Supplies only DateOfRecord, taken from the local clock at call time rather than from any log
    ''' data.
    ''' </summary>
    Public Function GetParametersForCommonFieldsLog() As Dictionary(Of String, Object)

        Dim parameters As New Dictionary(Of String, Object)

        Dim dtDate As DateTime

        dtDate = DateTime.Now

        parameters.Add("DateOfRecord", dtDate)

        Return parameters

    End Function

    Public Function GetParametersForGroupToCommonIdLog(commonId As Integer, groupId As Integer) As Dictionary(Of String, Object)

        Dim parameters As New Dictionary(Of String, Object)

        Dim dtDate As DateTime

        dtDate = DateTime.Now

        parameters.Add("DateOfRecord", dtDate)
        parameters.Add("GroupId", groupId)
        ' The key here is spelled CommonId, while GetParametersForLogType uses CommonID; the
        ' dictionary's default string comparer is case-sensitive, so these are distinct keys.
        parameters.Add("CommonId", commonId)

        Return parameters

    End Function

    ''' <summary>
    ''' Returns Nothing for any LogType outside the six handled cases, so an unknown type produces
    ''' no table name rather than an exception.
    ''' </summary>
    Public Function GetTableNameFromLogType(ByVal loggingType As LogType) As String

        Dim tableName As String = Nothing

        Select Case loggingType
            Case LogType.ApplicationLog
                tableName = "ApplicationLogs"
            Case LogType.DeleteLog
                tableName = "DeleteLogs"
            Case LogType.ViolationLog
                tableName = "ViolationLogs"
            Case LogType.WebsiteLog
                tableName = "WebsiteLogs"
            Case LogType.WindowLog
                tableName = "WindowLogs"
            Case LogType.PrintLog
                tableName = "PrintLogs"
        End Select

        Return tableName

    End Function

End Module
End Namespace
