' Holds one issue record, with its category, severity, status, read flag and the users assigned to
' it, and answers whether a given username is among those assignees.
Imports System.Reflection
Imports DataAccessLayer.Repository

Namespace DataAccess.Models
    <Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class SharpIssueItem
        Implements IRepositoryItem

        Public Property ID As Integer Implements IRepositoryItem.ID
        Public Property AssignedTo As IEnumerable(Of SharpUserItem)
        Public Property Issue As String
        Public Property Category As Integer
        Public Property SubCategory As Integer
        Public Property ContactDetails As String
        Public Property Notes As String
        Public Property IsRead As Boolean
        Public Property Severity As Integer
        Public Property Status As Integer
        Public Property CreatedDate As Date

        Public Function ContainsAssignedUser(username As String) As Boolean
            ' AssignedTo must be set before this is called, since Where on Nothing throws; the
            ' result is True when one or more assignees have an equal Username.
            Return IIf(AssignedTo.Where(Function(x) x.Username = username).Count > 0, True, False)
        End Function

    End Class
End Namespace
