' Two violation row shapes, a per-session history entry and a summary entry, both implementing
' IQueryMapping through DatasourceID. Each exposes a read-only RecordID built from DatasourceID
' and ID, so rows with equal IDs from different data sources still get different identifiers. ID
' and DatasourceID carry no Order value, so only the composite RecordID takes an ordered position.
Imports System.Reflection
Imports DataAccessLayer.Models.QueueObjects.QueryOperations
Imports DorsaTra.DataAccess.DTO.EnumerableResults
Imports DorsaTra.QueueUtilities

Namespace DataAccess.DTO.QueryResults

<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class ViolationSessionHistory

Implements IQueryMapping
	Public Property DatasourceID As Integer Implements IQueryMapping.DatasourceID
	Public Property ID As Integer
	<Order(0)> Public Property TimeOfLog As String
	<Order(1)> Public Property PolicyName As String
	<Order(2)> Public Property Trigger As String
	<Order(3)> Public Property ViolationType As Integer
	<Order(4)> Public Property Definition As String
	<Order(5)> Public Property ScreenshotLocation As String
	<Order(6)> Public Property VideoLocation As String
	<Order(7)> Public Property Severity As Integer
	<Order(8)> Public Property Notes As String
	''' <summary>
	''' Computed on every read with no setter, so it always follows the current DatasourceID and ID;
	''' for example, DatasourceID 3 and ID 42 give "3.42".
	''' </summary>
	<Order(9)> Public ReadOnly Property RecordID As String
		Get
			Return String.Format("{0}.{1}", Me.DatasourceID, Me.ID)
		End Get
	End Property
	<Order(10)> Public Property ViolationStatus As Integer
End Class

<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class ViolationSummaryResult

	Implements IQueryMapping
	Public Property ID As Integer
	Public Property DatasourceID As Integer Implements IQueryMapping.DatasourceID
	''' <summary>
	''' The summary puts the composite key first (Order 0), while the session history places it
	''' ninth.
	''' </summary>
	<Order(0)> Public ReadOnly Property RecordID As String
		Get
			Return String.Format("{0}.{1}", Me.DatasourceID, Me.ID)
		End Get
	End Property
	<Order(1)> Public Property TimeOfLog As String
	<Order(2)> Public Property ComputerName As String
	<Order(3)> Public Property UserName As String
	<Order(4)> Public Property VioType As Integer
	<Order(5)> Public Property Reason As String
	<Order(6)> Public Property ScreenshotLocation As String
	<Order(7)> Public Property Severity As Integer
	<Order(8)> Public Property Notes As String
	<Order(9)> Public Property VioStatus As Integer
	<Order(10)> Public Property VideoLocation As String
	<Order(11)> Public Property Trigger As String
	<Order(12)> Public Property PolicyName As String
	<Order(13)> Public Property Definition As String
	<Order(14)> Public Property ScreenshotMD5 As String
End Class
End Namespace
