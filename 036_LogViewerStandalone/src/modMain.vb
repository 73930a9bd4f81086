''' <summary>
''' Bridges LogViewerClient requests to the LogViewerServer held in the same module. Each client
''' event handler flattens its arguments into one string, with the command name first and the fields
''' joined by Chr(1). It hands that string to LogViewerNeedsData, which splits it back, picks the
''' matching server _Serialize call and returns that result through the handler's ByRef strReturn.
''' Report cancellation skips this path and calls the server directly. Both objects are shared
''' module fields created when the module is initialized, and CsvField is a standalone helper for
''' quoting CSV values.
''' </summary>
Module modMain
    ''' <summary>
    ''' Shared resource object created once for the module, with chineseGB passed as its language at
    ''' construction.
    ''' </summary>
    Public myLanguageResources As New LanguageResources.clsLanguageResources(LanguageResources.clsLanguageResources.Languages.chineseGB)


    ''' <summary>
    ''' Get or Set the LogViewerClient related events
    ''' </summary>
    Public WithEvents LogViewerClient As New LogViewerDll.LogManager_Client
    ''' <summary>
    ''' Initialize instance of the LogViewer server to respond to Client commands
    ''' </summary>
    Public LogViewerServer As New LogViewerDll.LogManager_Server
    ''' <summary>
    ''' Label used to invoke stuff to the GUI Thread
    ''' </summary>
    Public InvokeLabel As System.Windows.Forms.Label = Nothing


    ''' <summary>
    ''' Debugging purposes only, removed from distribution build
    ''' </summary>
    Public Sub LogError(pErr As String)

    End Sub

    ''' <summary>
    ''' Debugging purposes only, removed from distribution build.
    ''' </summary>
    Public Sub LogFunctionCall(pFunction As String)

    End Sub

    ''' <summary>
    ''' Packs eleven fields, with the command name at index 0 and the ten arguments after it. The
    ''' Booleans travel as their ToString text, such as True or False. No argument may contain
    ''' Chr(1), or every later field shifts by one position when split.
    ''' </summary>
    Private Sub m_LogViewerClient_EventDoReport(ByRef strReturn As String, iClientID As Integer, eWhat As Int32, strStartDate As String, strEndDate As String, strStartTime As String, strEndTime As String, strTerm1 As String, strTerm2 As String, bExact1 As Boolean, bExact2 As Boolean) Handles LogViewerClient.EventDoReport
        strReturn = LogViewerNeedsData("DoReport" & Chr(1) & iClientID & Chr(1) & eWhat.ToString & Chr(1) & strStartDate & Chr(1) & strEndDate & Chr(1) & strStartTime & Chr(1) & strEndTime & Chr(1) & strTerm1 & Chr(1) & strTerm2 & Chr(1) & bExact1.ToString & Chr(1) & bExact2.ToString)
    End Sub

    ''' <summary>
    ''' Eight fields in all; LogViewerNeedsData forwards indexes 1 to 7 to Search_Serialize, so the
    ''' argument order here must match that call.
    ''' </summary>
    Private Sub m_LogViewerClient_EventDoSearch(ByRef strReturn As String, strWhat As String, eWhere As Int32, strStartDate As String, strEndDate As String, strStartTime As String, strEndTime As String, searchType As Int32) Handles LogViewerClient.EventDoSearch
        strReturn = LogViewerNeedsData("DoSearch" & Chr(1) & strWhat & Chr(1) & eWhere.ToString & Chr(1) & strStartDate & Chr(1) & strEndDate & Chr(1) & strStartTime & Chr(1) & strEndTime & Chr(1) & searchType.ToString)
    End Sub

    Private Sub m_LogViewerClient_EventGetApplicationEntries(ByRef strReturn As String, strValue As String, strValue2 As String) Handles LogViewerClient.EventGetApplicationEntries
        strReturn = LogViewerNeedsData("GetApplicationEntries" & Chr(1) & strValue & Chr(1) & strValue2)
    End Sub

    ''' <summary>
    ''' GetDates carries no arguments, so the request is the command name alone.
    ''' </summary>
    Private Sub m_LogViewerClient_EventGetDates(ByRef strReturn As String) Handles LogViewerClient.EventGetDates
        strReturn = LogViewerNeedsData("GetDates")
    End Sub

    Private Sub m_LogViewerClient_EventGetDeletedFiles(ByRef strReturn As String, strValue As String, strValue2 As String) Handles LogViewerClient.EventGetDeletedFiles
        strReturn = LogViewerNeedsData("GetDeletedFiles" & Chr(1) & strValue & Chr(1) & strValue2)
    End Sub

    ''' <summary>
    ''' The only Get command with three values; the server call adds two empty strings after them.
    ''' </summary>
    Private Sub m_LogViewerClient_EventGetLogonTimes(ByRef strReturn As String, strValue As String, strValue2 As String, strValue3 As String) Handles LogViewerClient.EventGetLogonTimes
        strReturn = LogViewerNeedsData("GetLogonTimes" & Chr(1) & strValue & Chr(1) & strValue2 & Chr(1) & strValue3)
    End Sub

    Private Sub m_LogViewerClient_EventGetPCsUsedSpecificDateUser(ByRef strReturn As String, strValue As String, strValue2 As String) Handles LogViewerClient.EventGetPCsUsedSpecificDateUser
        strReturn = LogViewerNeedsData("GetPCsUsedSpecificDateUser" & Chr(1) & strValue & Chr(1) & strValue2)
    End Sub

    Private Sub m_LogViewerClient_EventGetPrintedDocs(ByRef strReturn As String, strValue As String, strValue2 As String) Handles LogViewerClient.EventGetPrintedDocs
        strReturn = LogViewerNeedsData("GetPrintedDocs" & Chr(1) & strValue & Chr(1) & strValue2)
    End Sub

    Private Sub m_LogViewerClient_EventGetUsersShort(ByRef strReturn As String, strValue As String) Handles LogViewerClient.EventGetUsersShort
        strReturn = LogViewerNeedsData("GetUsersShort" & Chr(1) & strValue)
    End Sub

    Private Sub m_LogViewerClient_EventGetViolations(ByRef strReturn As String, strValue As String, strValue2 As String) Handles LogViewerClient.EventGetViolations
        strReturn = LogViewerNeedsData("GetViolations" & Chr(1) & strValue & Chr(1) & strValue2)
    End Sub

    Private Sub m_LogViewerClient_EventGetViolationsForDate(ByRef strReturn As String, strValue As String) Handles LogViewerClient.EventGetViolationsForDate
        strReturn = LogViewerNeedsData("GetViolationsForDate" & Chr(1) & strValue)
    End Sub

    Private Sub m_LogViewerClient_EventGetWebsites(ByRef strReturn As String, strValue As String, strValue2 As String) Handles LogViewerClient.EventGetWebsites
        strReturn = LogViewerNeedsData("GetWebsites" & Chr(1) & strValue & Chr(1) & strValue2)
    End Sub

    Private Sub m_LogViewerClient_EventGetWindowCaptions(ByRef strReturn As String, strValue As String, strValue2 As String) Handles LogViewerClient.EventGetWindowCaptions
        strReturn = LogViewerNeedsData("GetWindowCaptions" & Chr(1) & strValue & Chr(1) & strValue2)
    End Sub

    ''' <summary>
    ''' The command text differs from the event name but matches the GetPrintoutsForDate case, which
    ''' is compared literally.
    ''' </summary>
    Private Sub m_LogViewerClient_EventPrintoutsForDate(ByRef strReturn As String, strValue As String) Handles LogViewerClient.EventPrintoutsForDate
        strReturn = LogViewerNeedsData("GetPrintoutsForDate" & Chr(1) & strValue)
    End Sub

    ''' <summary>
    ''' Cancellation needs no reply, so it bypasses the string protocol.
    ''' </summary>
    Private Sub m_LogViewerClient_EventCancelReport(iReportID As Integer) Handles LogViewerClient.EventCancelReport
        LogViewerServer.CancelReport(iReportID)
    End Sub

    Private Sub m_LogViewerClient_EventThrowError(ex As Exception) Handles LogViewerClient.EventThrowError
    End Sub


    Public LogFilesLocation As String = "D:\Development\TaltetraV3\Finished Files\Server\Data\Logs"
    ''' <summary>
    ''' Decodes a request built by the handlers above and returns the server's serialized answer, or
    ''' an empty string.
    ''' </summary>
    Private Function LogViewerNeedsData(p_Data As String) As String
        Try
            ' Index 0 is always the command name; an empty p_Data gives one empty element, which
            ' reaches Case Else.
            Dim pSplit() As String = p_Data.Split(Chr(1))
            Dim strReturn As String
            ' Case labels must match the handler strings exactly, including letter case; a command
            ' text with no matching case returns an empty string without any error.
            Select Case pSplit(0)
                Case "GetDates"
                    strReturn = LogViewerServer.GetDates_Serialize()
                Case "GetUsersShort"
                    strReturn = LogViewerServer.GetUsersShort_Serialize(pSplit(1))
                Case "GetApplicationEntries"
                    strReturn = LogViewerServer.GetEntries_Application_Serialize(pSplit(1), pSplit(2))
                Case "GetDeletedFiles"
                    strReturn = LogViewerServer.GetEntries_DeletedFile_Serialize(pSplit(1), pSplit(2))
                Case "GetLogonTimes"
                    strReturn = LogViewerServer.GetLogonTimes_Serialize(pSplit(1), pSplit(2), pSplit(3), "", "")
                Case "GetPCsUsedSpecificDateUser"
                    strReturn = LogViewerServer.GetPCsUsed_Serialize(pSplit(1), pSplit(2))
                Case "GetPrintedDocs"
                    strReturn = LogViewerServer.GetEntries_PrintedDoc_Serialize(pSplit(1), pSplit(2))
                Case "GetViolations"
                    strReturn = LogViewerServer.GetEntries_Violation_Serialize(pSplit(1), pSplit(2))
                Case "GetWebsites"
                    strReturn = LogViewerServer.GetEntries_URLs_Serialize(pSplit(1), pSplit(2))
                Case "GetWindowCaptions"
                    strReturn = LogViewerServer.GetEntries_WindowsCaptions_Serialize(pSplit(1), pSplit(2))
                Case "DoSearch"
                    strReturn = LogViewerServer.Search_Serialize(pSplit(1), pSplit(2), pSplit(3), pSplit(4), pSplit(5), pSplit(6), pSplit(7))
                Case "DoReport"
                    ' Indexes 1 to 10 are, in order, client ID, report kind, start and end date,
                    ' start and end time, two search terms and two exact flags, all passed on as
                    ' strings.
                    strReturn = LogViewerServer.Report_Serialize(pSplit(1), pSplit(2), pSplit(3), pSplit(4), pSplit(5), pSplit(6), pSplit(7), pSplit(8), pSplit(9), pSplit(10))
                Case "GetViolationsForDate"
                    strReturn = LogViewerServer.GetViolationsForDate_Serialize(pSplit(1))
                Case "GetPrintoutsForDate"
                    strReturn = LogViewerServer.GetPrintoutsForDate_Serialize(pSplit(1))
                Case Else
                    strReturn = ""
            End Select
            Return strReturn
        Catch ex As Exception
            ' Any exception becomes an empty string, so callers cannot tell a failure from an
            ' empty result. This includes an IndexOutOfRangeException when a request has fewer
            ' fields than its case reads.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' One CSV field: text holding a comma, quote or line break is quoted, its quotes doubled;
    ''' Nothing gives "".
    ''' </summary>
    Public Function CsvField(ByVal value As String) As String
        If value Is Nothing Then Return ""
        ' IndexOfAny gives -1 when none of the four characters appears, so plain text, including
        ' an empty string, passes through unchanged.
        If value.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return value
        ' Example: say "hi", ok contains a comma, so its quotes are doubled and the whole value is
        ' wrapped, giving "say ""hi"", ok".
        Return """" & value.Replace("""", """""") & """"
    End Function

End Module
