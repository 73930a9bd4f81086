' Carries a report request: ReportRequest holds the report type, timestamp, target ID and
' extra-data flag, plus a ReportQuery parsed from a raw string whose fields are separated by the
' character with code 1. ReportQuery fills its own fields and the inherited User, Computer,
' SelectedGroupId and date range from fixed positions. SecurityLog splits a similar delimited
' string into action, user, host and extra data.
Imports ApplicationDataDLL
Imports DorsaTra.DataAccess.DTO.QueryResults
Imports DorsaTra.QueueUtilities
Imports DorsaTra.DataAccess.DTO

Namespace DataAccess.DTO
Public Class ReportRequest
	Public Property ReportType As LogViewerReportType
	Public Property TimeStamp As String
	Public Property ReportParams As ReportQuery
	Public Property TaltetraID As Integer
	Public Property IsExtraDataReport As Boolean

	Public Sub New(reportType As LogViewerReportType, reportParams As String, sendToTaltetraID As Integer, reportTimeStamp As String, Optional sForExtraData As Boolean = False)
		Me.ReportType = reportType
		' Parsing happens here, so a malformed parameter string makes the constructor throw.
		Me.ReportParams = New ReportQuery(reportParams)
		Me.TaltetraID = sendToTaltetraID
		Me.TimeStamp = reportTimeStamp
		Me.IsExtraDataReport = sForExtraData
	End Sub
End Class

Public Class ReportQuery
	Inherits QueryObjectBase

	Private Property DatabaseName As String
	Public Property CustomSQLValue As String

	Public Sub New()

	End Sub

	Public Sub New(itemRaw As String)
		' At least eight fields are required; an empty string splits into one element and fails on
		' the first index.
		ParseItems(itemRaw.Split(ChrW(1)))
	End Sub

	Private Sub ParseItems(itemRaw() As String)
		' Field layout: 0 database, 1 user, 2 computer, 3 to 6 start date, start time, end date,
		' end time, 7 custom SQL, optional 8 group id.
		Dim sStringStartDate As String = itemRaw(3)
		Dim sStringStartTime As String = itemRaw(4)
		Dim sStringEndDate As String = itemRaw(5)
		Dim sStringEndTime As String = itemRaw(6)
		' The arguments are passed as start date, end date, start time, end time, which differs
		' from their order in the raw string.
		ParseDatetimeFields(sStringStartDate, sStringEndDate, sStringStartTime, sStringEndTime)

		Me.DatabaseName = itemRaw(0)
		Me.User = itemRaw(1)
		Me.Computer = itemRaw(2)
		Me.CustomSQLValue = itemRaw(7)
		Dim groupId As Integer = 0
		' The ninth field is optional; if it is missing or not an integer, SelectedGroupId keeps
		' whatever value it already had.
		If itemRaw.Count > 8 AndAlso Integer.TryParse(itemRaw(8), groupId) Then
			Me.SelectedGroupId = groupId
		End If
	End Sub

	Public Function HasCustomSQLValueString() As Boolean
		Return Not String.IsNullOrWhiteSpace(CustomSQLValue)
	End Function

End Class

Public Class SecurityLog

	Public Property DateOfRecord As DateTime

	Public Property Username As String
	Public Property Hostname As String
	Public Property Action As Integer
	Public Property ExtraData As String

	Public Sub New()
		' DateOfRecord is the local time of construction, never a parsed value.
		DateOfRecord = DateTime.Now
	End Sub

	Public Sub New(rawString As String)
		Dim fields = rawString.Split(ChrW(1))
		' CInt throws on a non-numeric first field, and at least four fields must be present.
		Action = CInt(fields(0))
		Username = fields(1)
		Hostname = fields(2)
		ExtraData = fields(3)
		DateOfRecord = DateTime.Now

	End Sub

End Class

End Namespace
