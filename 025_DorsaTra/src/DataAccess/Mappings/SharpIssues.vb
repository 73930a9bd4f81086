' Converts issue records between the internal clsSharpIssue type and the repository SharpIssueItem
' model. The main reshaping is the assignee list: internally it is one comma-separated string, and
' in the model it is a list of SharpUserItem entries, one per name.
Imports ApplicationDataDLL.clsTaltetraSettings
Imports DorsaTra.DataAccess.Models

Namespace DataAccess.Mappings
Public Module SharpIssues

    Public Function InternalToRepo(internal As clsSharpIssue) As SharpIssueItem

        ' Split neither trims nor drops empty pieces, so "a,,b" yields three users, one with an
        ' empty name, and an empty string yields a single user with an empty name.
        Dim aUsers = internal.assignto.Split(",")

        Dim assignedToUsers As New List(Of SharpUserItem)

        For Each user In aUsers
            assignedToUsers.Add(New SharpUserItem() With {
                                .Username = user
                           })
        Next

        Return New SharpIssueItem() With {
            .ID = internal.id,
            .Issue = internal.issue,
            .ContactDetails = internal.contact,
            .Category = internal.catagory,
            .SubCategory = internal.subCatagory,
            .CreatedDate = internal.UTCDateReported,
            .Severity = internal.severity,
            .Status = internal.status,
            .IsRead = internal.Read,
            .Notes = internal.notes,
            .AssignedTo = assignedToUsers
            }

    End Function

    Public Function RepoToInternal(repo As SharpIssueItem) As clsSharpIssue

        Dim aUsers = repo.AssignedTo.Select(Function(x) x.Username).ToArray

        Dim cSharpIssue As New clsSharpIssue

        With cSharpIssue
            .id = repo.ID
            .issue = repo.Issue
            .contact = repo.ContactDetails
            .catagory = repo.Category
            .subCatagory = repo.SubCategory
            .UTCDateReported = repo.CreatedDate
            .severity = repo.Severity
            .status = repo.Status
            .Read = repo.IsRead
            ' Notes is the only field guarded against Nothing; a missing value is stored as an
            ' empty string.
            .notes = If(repo.Notes Is Nothing, String.Empty, repo.Notes)
            ' Joining the usernames with commas reverses the Split in InternalToRepo; an empty
            ' AssignedTo list gives an empty string.
            .assignto = String.Join(",", aUsers)
        End With

        Return cSharpIssue

    End Function

End Module
End Namespace
