' Plain data holders for log query rows: violation counts per user and computer, window-caption,
' website, deleted-path and application log entries, and a combined row with type, date, time,
' computer, user, details and screenshot and video references. Each property carries an Order
' value counting from zero, which fixes its position within the row; none of the classes has any
' behavior of its own.
Imports System.Reflection
Imports DorsaTra.QueueUtilities

Namespace DataAccess.DTO.QueryResults

<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class ViolationCounts

	''' <summary>
	''' Count takes the first position, ahead of the user and computer it is tallied for.
	''' </summary>
	<Order(0)> Public Property Count As Integer
	<Order(1)> Public Property User As String
	<Order(2)> Public Property Computer As String
End Class

<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class UserWindowLogResult

	<Order(0)> Public Property TimeOfLog As String
	<Order(1)> Public Property WindowCaption As String
	<Order(2)> Public Property User As String

End Class

<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class UserWebsiteLog

	<Order(0)> Public Property TimeOfLog As String
	<Order(1)> Public Property URL As String
	<Order(2)> Public Property User As String

End Class

<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class UserDeletedLogsResult

	''' <summary>
	''' Deleted-path rows and application rows have the same shape: time, path, user.
	''' </summary>
	<Order(0)> Public Property TimeOfLog As String
	<Order(1)> Public Property Path As String
	<Order(2)> Public Property User As String

End Class


<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class UserApplicationLogResult

	<Order(0)> Public Property TimeOfLog As String
	<Order(1)> Public Property Path As String
	<Order(2)> Public Property User As String

End Class

''' <summary>
''' Combined row covering every log kind, told apart by Type; unlike the classes above, it has no
''' attribute on the class itself.
''' </summary>
Public Class UserDataAllLogResult

    <Order(0)> Public Property Type As String
    <Order(1)> Public Property DateOfLog As String
    <Order(2)> Public Property TimeOfLog As String
    <Order(3)> Public Property ComputerName As String
    <Order(4)> Public Property Username As String
    <Order(5)> Public Property Details As String
    <Order(6)> Public Property Screenshot As String
    <Order(7)> Public Property Video As String
End Class

End Namespace
