' Wraps the log repository for adding client and security logs, creating common log row IDs, and
' linking groups to a common ID. CreateLogDTOObject parses a raw batch of logs into client-log
' DTOs and applies an optional offline username and date. It keeps only logs of a known type,
' after generating their alert results. Each parsed log is given the Images folder under the file
' location and the screenshot filename generator.
Imports ApplicationDataDLL
Imports DorsaTra.DataAccess.Repositories
Imports log4net
Imports DorsaTra.DataAccess.DTO

Namespace DataAccess

Public Class iLogHighLevelAPI

    Public Property ScreenshotFilenameGenerator As ScreenshotFilenameGenerator

    Private repo As iLogRepository
    Private logFileLocation As String

    Private ReadOnly Property GetLogfileImageLocation As String
        Get
            Return IO.Path.Combine(logFileLocation, "Images")
        End Get
    End Property


    Public Sub New(ByVal fileLocation As String)
        repo = New DorsaTra.DataAccess.Repositories.iLogRepository()
        logFileLocation = fileLocation
        ScreenshotFilenameGenerator = New ScreenshotFilenameGenerator
    End Sub

    Public Overridable Sub AddNewLog(clientSessionLog As DTO.ClientLog)
        repo.AddLogToDatabase(clientSessionLog)
    End Sub

    Public Overridable Function CreateCommonLogRowId() As Integer
        Return repo.CreateCommonLogRowId()
    End Function

    Public Sub CreateGroupToCommonIdLinkRecords(commonId As Integer, groupList As List(Of ClientLogGroup))
        ' One link record is created per group, in list order.
        For Each group In groupList
            repo.CreateSingleGroupToCommonIdRecord(commonId, group)
        Next
    End Sub

    Public Sub AddNewSecurityLog(secuirtyLog As DTO.SecurityLog)
        repo.AddSecuirtyLogToDatabase(secuirtyLog)
    End Sub

    Public Function CreateLogDTOObject(rawLogDataString As String, offlineUsername As String, offlineLogDate As String) As IEnumerable(Of DTO.ClientLog)
        Dim logDTOList = New List(Of DTO.ClientLog)
        If String.IsNullOrWhiteSpace(rawLogDataString) Then Return logDTOList

        ' Logs in the batch are separated by character code 2, and blank pieces are skipped. For
        ' example, "a", separator, "b", separator splits into "a", "b" and "", which yields two
        ' logs.
        Dim rawLogs() As String = rawLogDataString.Split(Chr(2))
        Dim offlineUsernameactive = Not String.IsNullOrWhiteSpace(offlineUsername)
        Dim offlineLogDateActive = Not String.IsNullOrWhiteSpace(offlineLogDate)
        For Each rawLog As String In rawLogs
            If Not String.IsNullOrWhiteSpace(rawLog) Then
                Dim currentLogDTO = New DTO.ClientLog
                ' The constructor receives a flag for whether an offline username was given,
                ' together with the raw offline date; both values are also assigned afterwards
                ' when they are not blank.
                currentLogDTO.LogData = New ApplicationDataDLL.clsLog(rawLog, GetLogfileImageLocation, offlineUsernameactive, offlineLogDate, ScreenshotFilenameGenerator)

                If (offlineLogDateActive) Then
                    currentLogDTO.LogData.OfflineLogDate = offlineLogDate
                End If

                If (offlineUsernameactive) Then
                    currentLogDTO.LogData.OfflineUsername = offlineUsername
                End If

                ' Logs whose type resolves to iUnknown are dropped without alert data.
                If (currentLogDTO.LogData.LogType <> LogTypes.iUnknown) Then
                    currentLogDTO.GenerateAlertResultsData()
                    logDTOList.Add(currentLogDTO)
                End If
            End If
        Next
        Return logDTOList

    End Function

End Class

End Namespace
