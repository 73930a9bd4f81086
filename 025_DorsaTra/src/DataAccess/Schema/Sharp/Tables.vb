' Declares the row shapes for three tables: issues, users, and a link table in which each row
' pairs one IssueID with one UserID.
Imports System.Reflection
Imports DataAccessLayer.Attributes
Imports DataAccessLayer.Models.SchemaParser

Namespace DataAccess.Schema.Sharp
<Name("SharpIssues")>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Friend Class SharpIssuesTable
    Implements IIDTable
#Region "Properties"
    Public Property ID As Integer Implements IIDTable.ID
    Public Property Issue As String
    Public Property ContactDetails As String
    ''' <summary>
    ''' Category, SubCategory, Severity and Status are plain integers, and nothing here limits their
    ''' range.
    ''' </summary>
    Public Property Category As Integer
    Public Property SubCategory As Integer
    Public Property CreatedDate As Date
    Public Property Severity As Integer
    Public Property Status As Integer
    Public Property IsRead As Integer
    Public Property Notes As String

#End Region
End Class

<Name("SharpUsers")>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Friend Class SharpUsersTable
    Implements IIDTable
#Region "Properties"
    Public Property ID As Integer Implements IIDTable.ID
    Public Property Username As String

#End Region

End Class
''' <summary>
''' Implements ITableObject rather than IIDTable, so it has no ID property, and its two columns are
''' its only content.
''' </summary>
<Name("SharpUsersToIssues")>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Friend Class SharpUsersToIssuesTable
    Implements ITableObject
#Region "Properties"
    Public Property IssueID As Integer
    Public Property UserID As Integer

#End Region

End Class

End Namespace
