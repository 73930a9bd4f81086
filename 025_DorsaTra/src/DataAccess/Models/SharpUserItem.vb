' Names one user by username with a repository ID; SharpIssueItem keeps a collection of these as
' assignees and matches them on Username.
Imports System.Reflection
Imports DataAccessLayer.Repository

Namespace DataAccess.Models
    <Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class SharpUserItem
        Implements IRepositoryItem

        Public Property ID As Integer Implements IRepositoryItem.ID
        Public Property Username As String

        Public Sub New()

        End Sub

        Public Sub New(username As String)
            Me.Username = username
        End Sub
    End Class
End Namespace
