' Provides a single locked entry point over two repositories, one for issues and one for users,
' both opened on the same file location. Most update methods take one string holding two fields,
' split by ParseUpdateData into a typed pair. The issue methods then look up an issue by id,
' change one property and save it back, logging when the id is not found. Every public member and
' private helper takes dataAccessLock, so repository calls from different threads never
' interleave. Helpers lock again while already inside a lock, which is allowed because a thread
' can re-enter a monitor it already holds. NewIssueReported and RemovedUser are raised while the
' lock is still held.
Imports log4net
Imports DorsaTra.DataAccess.Repositories
Imports DorsaTra.DataAccess.Models
Imports TaltetraCommon
Imports ApplicationDataDLL

Namespace DataAccess
Public Class SharpHighLevelAPI

    Private Shared ReadOnly Logger As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Public Event NewIssueReported(issue As SharpIssueItem)
    Public Event RemovedUser(username As String)

    Private issuesRepo As SharpIssuesRepository

    Private userRepo As SharpUserRepository

    ''' <summary>
    ''' Monitor for every repository call in this class, including the nested locks taken by the
    ''' private helpers.
    ''' </summary>
    Private dataAccessLock As New Object

    ''' <summary>
    ''' Both repositories are built from the same fileLocation, so issues and users are read from
    ''' and written to the same store.
    ''' </summary>
    Public Sub New(fileLocation As String)
        issuesRepo = New SharpIssuesRepository(fileLocation)
        userRepo = New SharpUserRepository(fileLocation)
    End Sub

    ''' <summary>
    ''' thedata is "currentUsername" &amp; ChrW(1) &amp; "newUsername". If either name is unknown,
    ''' nothing changes and no event is raised. Otherwise the current user's issue assignments move
    ''' to the new user first, and only then is the current user removed and RemovedUser raised.
    ''' </summary>
    Public Sub ReplaceUser(thedata As String)
        SyncLock dataAccessLock
            Dim items = ParseUpdateData(Of String, String)(thedata)
            Dim currentUser = userRepo.GetUserByUsername(items.Item1)
            Dim newUser = userRepo.GetUserByUsername(items.Item2)
            If currentUser Is Nothing Or newUser Is Nothing Then Exit Sub
            issuesRepo.ReplaceAssignedUser(newUser, currentUser)
            userRepo.Remove(currentUser)
            RaiseEvent RemovedUser(currentUser.Username)
        End SyncLock
    End Sub

    Public Function GetUser(username As String) As SharpUserItem
        SyncLock dataAccessLock
            Return userRepo.GetUserByUsername(username)
        End SyncLock
    End Function


    Public Function GetIssuesByUsername(user As SharpUserItem) As IEnumerable(Of SharpIssueItem)
        SyncLock dataAccessLock
            Return issuesRepo.GetIssuesByUsername(user)
        End SyncLock
    End Function

    Public Function GetAllIssues() As IEnumerable(Of SharpIssueItem)
        SyncLock dataAccessLock
            Return issuesRepo.FindAll()
        End SyncLock
    End Function

    Public Function GetAllUsers() As IEnumerable(Of SharpUserItem)
        SyncLock dataAccessLock
            Return userRepo.FindAll()
        End SyncLock
    End Function

    ''' <summary>
    ''' The argument arrives as Object and is converted to String. No duplicate check is made here
    ''' before the add.
    ''' </summary>
    Public Sub AddUser(username As Object)
        SyncLock dataAccessLock
            userRepo.Add(New SharpUserItem(CType(username, String)))
        End SyncLock
    End Sub

    ''' <summary>
    ''' An unknown username is ignored silently, and RemovedUser fires only when a user was actually
    ''' removed.
    ''' </summary>
    Public Sub DeleteUser(username As String)
        SyncLock dataAccessLock
            Dim user As SharpUserItem = userRepo.GetUserByUsername(username)
            If user IsNot Nothing Then
                userRepo.Remove(user)
                RaiseEvent RemovedUser(user.Username)
            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' Returns one of three codes. "TRUE" means the user is unknown or holds no issues.
    ''' "CAN_REPLACE" means the user holds issues but the second count, issues with no other users
    ''' present, is zero. "MUST_REPLACE" covers the rest. For example, a user on 3 issues that each
    ''' have another assignee gets CAN_REPLACE, but if one of those 3 has no other assignee the
    ''' result is MUST_REPLACE.
    ''' </summary>
    Public Function CanDeleteUser(username As String) As String
        SyncLock dataAccessLock
            Dim user As SharpUserItem = userRepo.GetUserByUsername(username)
            If user Is Nothing Then
                Return "TRUE"
            End If

            If issuesRepo.GetNumberOfIssuesUserCurrentlyHas(user) = 0 Then
                Return "TRUE"
            ElseIf issuesRepo.GetNumberOfIssuesUserWhereNoOtherUsersArePresent(user) = 0 Then
                Return "CAN_REPLACE"
            Else
                Return "MUST_REPLACE"
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' issueString is XML, which GetIssuesData turns into a repository item. Event handlers receive
    ''' the same item that was added.
    ''' </summary>
    Public Sub ReportIssue(issueString As String)
        SyncLock dataAccessLock
            Dim issue = GetIssuesData(issueString)
            issuesRepo.Add(issue)
            RaiseEvent NewIssueReported(issue)
        End SyncLock
    End Sub

    ''' <summary>
    ''' thedata is "issueId" &amp; ChrW(1) &amp; "notes text". The notes replace the old value
    ''' entirely, and a missing id is only logged.
    ''' </summary>
    Public Sub UpdateIssue(thedata As String)
        SyncLock dataAccessLock
            Dim items = ParseUpdateData(Of Integer, String)(thedata)
            Logger.InfoFormat("UpdateIssue - Updating confide entry, Id: {0}, issue text changed", items.Item1)
            Dim issue As SharpIssueItem = issuesRepo.FindByID(items.Item1)
            If issue IsNot Nothing Then
                issue.Notes = items.Item2
                issuesRepo.Update(issue)
            Else
                Logger.InfoFormat("UpdateIssue - Unable to find confide entry to update Id: {0} while updating issue", items.Item1)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' thedata is "issueId" &amp; ChrW(1) &amp; "categoryId", and both fields are converted to
    ''' Integer.
    ''' </summary>
    Public Sub SetCategory(thedata As String)
        SyncLock dataAccessLock
            Dim items = ParseUpdateData(Of Integer, Integer)(thedata)
            Logger.InfoFormat("SetCategory - Updating confide entry, Id: {0} to category: {1}", items.Item1, items.Item2)
            Dim issue As SharpIssueItem = issuesRepo.FindByID(items.Item1)
            If issue IsNot Nothing Then
                issue.Category = items.Item2
                issuesRepo.Update(issue)
            Else
                Logger.InfoFormat("SetCategory - Unable to find confide entry to update Id: {0} to category: {1}", items.Item1, items.Item2)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same pattern as SetCategory, applied to SubCategory.
    ''' </summary>
    Public Sub SetSubCategory(thedata As String)
        SyncLock dataAccessLock
            Dim items = ParseUpdateData(Of Integer, Integer)(thedata)
            Logger.InfoFormat("SetSubCategory - Updating confide entry, Id: {0} to sub-category: {1}", items.Item1, items.Item2)
            Dim issue As SharpIssueItem = issuesRepo.FindByID(items.Item1)
            If issue IsNot Nothing Then
                issue.SubCategory = items.Item2
                issuesRepo.Update(issue)
            Else
                Logger.InfoFormat("SetSubCategory - Unable to find confide entry to update Id: {0} to sub-category: {1}", items.Item1, items.Item2)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same pattern as SetCategory, applied to Severity.
    ''' </summary>
    Public Sub SetSeverity(thedata As String)
        SyncLock dataAccessLock
            Dim items = ParseUpdateData(Of Integer, Integer)(thedata)
            Logger.InfoFormat("SetSeverity - Updating confide entry, Id: {0} to severity: {1}", items.Item1, items.Item2)
            Dim issue As SharpIssueItem = issuesRepo.FindByID(items.Item1)
            If issue IsNot Nothing Then
                issue.Severity = items.Item2
                issuesRepo.Update(issue)
            Else
                Logger.InfoFormat("SetSeverity - Unable to find confide entry to update Id: {0} to severity: {1}", items.Item1, items.Item2)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same pattern as SetCategory, applied to Status.
    ''' </summary>
    Public Sub SetStatus(thedata As String)
        SyncLock dataAccessLock
            Dim items = ParseUpdateData(Of Integer, Integer)(thedata)
            Logger.InfoFormat("SetStatus - Updating confide entry, Id: {0} to status: {1}", items.Item1, items.Item2)
            Dim issue As SharpIssueItem = issuesRepo.FindByID(items.Item1)
            If issue IsNot Nothing Then
                issue.Status = items.Item2
                issuesRepo.Update(issue)
            Else
                Logger.InfoFormat("SetStatus - Unable to find confide entry to update Id: {0} to status: {1}", items.Item1, items.Item2)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The second field is a comma-separated list of usernames, and unknown names are dropped. For
    ''' example, "7" &amp; ChrW(1) &amp; "userA,userB,userX" with userX unknown assigns userA and
    ''' userB to issue 7. Names are not trimmed, and the list passed on may be empty.
    ''' </summary>
    Public Sub SetAssignedTo(thedata As String)
        SyncLock dataAccessLock
            Dim items = ParseUpdateData(Of Integer, String)(thedata)
            Dim issue As SharpIssueItem = issuesRepo.FindByID(items.Item1)
            If issue IsNot Nothing Then
                Dim usernames() As String = items.Item2.Split(","c)
                Dim users As New List(Of SharpUserItem)
                For Each username As String In usernames
                    Dim user As SharpUserItem = userRepo.GetUserByUsername(username)
                    If user IsNot Nothing Then users.Add(user)
                Next
                issuesRepo.AssignUsersToIssue(issue, users)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The whole string must be an issue id. CType throws InvalidCastException on non-numeric text.
    ''' </summary>
    Public Sub IssueSetRead(thedata As String)
        SyncLock dataAccessLock
            Dim issueId As Integer = CType(thedata, Integer)

            Call SetIssueMarkedAsRead(issueId, True)
        End SyncLock
    End Sub

    Public Sub IssueSetUnRead(thedata As String)
        SyncLock dataAccessLock
            Dim issueId As Integer = CType(thedata, Integer)

            Call SetIssueMarkedAsRead(issueId, False)
        End SyncLock
    End Sub

    Public Sub DeleteExpiredIssues(expiryDate As Date)
        SyncLock dataAccessLock
            issuesRepo.DeleteExpiredIssues(expiryDate)
        End SyncLock
    End Sub

#Region "Private Methods"

    ''' <summary>
    ''' Shared by IssueSetRead and IssueSetUnRead. An unknown id leaves the store unchanged.
    ''' </summary>
    Private Sub SetIssueMarkedAsRead(issueID As Integer, isRead As Boolean)
        SyncLock dataAccessLock
            Dim item = issuesRepo.FindByID(issueID)
            If item IsNot Nothing Then
                item.IsRead = isRead
                issuesRepo.Update(item)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Splits on ChrW(1) and uses only the first two fields; extra fields are ignored, and fewer
    ''' than two throws IndexOutOfRangeException. Each field is converted to its type parameter, so
    ''' "42" &amp; ChrW(1) &amp; "3" as (Integer, Integer) gives (42, 3), while text for an Integer
    ''' field throws.
    ''' </summary>
    Private Function ParseUpdateData(Of T1, T2)(data As String) As Tuple(Of T1, T2)
        SyncLock dataAccessLock
            Dim items As String() = data.Split(ChrW(1))
            Dim value1 As Object = items(0)
            Dim value2 As Object = items(1)
            Return New Tuple(Of T1, T2)(CType(value1, T1), CType(value2, T2))
        End SyncLock
    End Function

    ''' <summary>
    ''' Deserialises the XML into the settings issue type, then maps it to the repository's
    ''' SharpIssueItem.
    ''' </summary>
    Private Function GetIssuesData(issueAsString As String) As SharpIssueItem
        SyncLock dataAccessLock
            Return Mappings.SharpIssues.InternalToRepo(clsXMLSerialise.DeSerialise(Of clsTaltetraSettings.clsSharpIssue)(issueAsString))
        End SyncLock
    End Function

#End Region
End Class
End Namespace
