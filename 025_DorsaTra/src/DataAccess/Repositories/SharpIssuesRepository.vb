' Stores issues in the SharpIssues table of a SQLite file and keeps their user assignments in the
' SharpUsersToIssues link table. Reads join SharpUsers to fill each issue's AssignedTo list. The
' base repository writes the issue rows themselves through Connection and Mapping, and the
' overrides here add the link-table work around those calls. Construction first resolves the
' schema, then deletes link rows already carrying the ID the next insert is expected to get. All
' public data methods take databaseLock, and helpers that lock again rely on SyncLock being
' re-entrant on the same thread.
Imports System.Data.SQLite
Imports DataAccessLayer.Connection.Abstraction
Imports DataAccessLayer.Models.QueueObjects.QueryOperations
Imports DataAccessLayer.Queries.CommandBuilder.Conditions
Imports DataAccessLayer.Repository
Imports DataAccessLayer.Warehousing
Imports DorsaTra.DataAccess.Models
Imports DorsaTra.DataAccess.Schema.Sharp

Namespace DataAccess.Repositories
    Public Class SharpIssuesRepository
        Inherits Repository(Of SharpIssueItem)

        Private ReadOnly connectionString As String
        ''' <summary>
        ''' Serialises compound steps of this instance, such as inserting and then reading MAX(ID)
        ''' in Add. It is per instance, so it orders nothing between two repositories opened on the
        ''' same file.
        ''' </summary>
        Private databaseLock As New Object

        Public Sub New(fileLocation As String)
            MyBase.New("SharpIssues")
            ' The database is sharpData.iLogData under fileLocation, opened as SQLite version 3.
            ' SharpUserRepository builds the same string, so both classes work on one file.
            connectionString = String.Format("Data Source={0};Version=3", IO.Path.Combine(fileLocation, "sharpData.iLogData"))

            ' Schema resolution must come before the check below, which queries SharpIssues and
            ' SharpUsersToIssues.
            Initialise()
            CheckForAndFixInvalidIssueNumbers()
        End Sub

        Public Overrides Function Connection() As IDbConnection
            ' A new, unopened connection is returned on each call. Every method opens its own and
            ' disposes it through Using, so no connection spans two methods.
            Dim factory = New DataAccessLayer.Connection.ConnectionFactory
            Return factory.GetInactiveConnection("SQLite", connectionString)
        End Function

        ''' <summary>
        ''' These are the column values the base repository writes for an issue. AssignedTo is left
        ''' out because assignments exist only as rows in SharpUsersToIssues.
        ''' </summary>
        Protected Overrides Function Mapping(item As SharpIssueItem) As Object
            Return New With {
                item.ID,
                item.Issue,
                item.Category,
                item.SubCategory,
                item.ContactDetails,
                item.Notes,
                item.IsRead,
                item.Severity,
                item.Status,
                item.CreatedDate
            }
        End Function

        ' This fixes a bug where the issue id is taken from any associated user with an assigned issue ID which is non-existent (i.e cached from a deleted issue)
        Private Sub CheckForAndFixInvalidIssueNumbers()
            SyncLock databaseLock

                ' Example: if the highest issue ID is 41, the code treats 42 as the ID of the next
                ' insert, so link rows already holding IssueID 42 would attach to that new issue.
                Dim nextAutoIssueID As Integer = GetCurrentIssueID() + 1

                Dim countOfAssignmentsWithNextAutoIssueID As Integer = 0

                Using connection = Me.Connection
                    connection.Open
                    countOfAssignmentsWithNextAutoIssueID = ExecuteScalar(Of Integer)(connection, "SELECT COUNT(*) FROM SharpUsersToIssues WHERE IssueID = @issueID", New With {.issueID = nextAutoIssueID})
                End Using

                ' Deletion runs only when stale rows exist. RemoveAllAssignedUsersForIssue takes
                ' databaseLock again, which works because the same thread already holds it.
                If countOfAssignmentsWithNextAutoIssueID > 0 Then
                    RemoveAllAssignedUsersForIssue(nextAutoIssueID)
                End If

            End SyncLock
        End Sub

        Public Overloads Overrides Function Add(item As SharpIssueItem) As Integer
            Dim rowID As Integer = 0

            SyncLock databaseLock
                ' The base class inserts the issue row. The new ID is then read as MAX(ID), and
                ' databaseLock keeps this instance's other inserts from landing in between.
                MyBase.Add(item)

                ' Example: after an insert into a table whose highest ID was 41, this returns 42,
                ' and each username with a SharpUsers row is linked to issue 42.
                Dim autoIssueID As Integer = GetCurrentIssueID()

                Using connection = Me.Connection
                    connection.Open()

                    ' INSERT…SELECT turns usernames into user IDs; names with no SharpUsers row
                    ' are skipped. The method returns autoIssueID.
                    ExecuteNonQuery(connection, "INSERT INTO SharpUsersToIssues (UserID, IssueID) SELECT ID, @issueID FROM SharpUsers WHERE Username IN @usernames", rowID, New With {.issueID = autoIssueID, .usernames = item.AssignedTo.Select(Function(x) x.Username)})

                End Using

                ' rowID first receives the link insert's row count from ExecuteNonQuery and is
                ' overwritten here.
                rowID = autoIssueID
            End SyncLock

            Return rowID
        End Function

        Public Overloads Overrides Sub Update(item As SharpIssueItem)
            SyncLock databaseLock
                ' Only the issue row is written; existing assignments stay as they are. They are
                ' changed through AssignUsersToIssue or ReplaceAssignedUser.
                MyBase.Update(item)
            End SyncLock
        End Sub

        Public Overloads Overrides Sub Remove(item As SharpIssueItem)
            SyncLock databaseLock
                ' Link rows are removed before the issue row, so no assignment is left for an ID
                ' that a later issue may receive.
                RemoveAllAssignedUsersForIssue(item.ID)
                MyBase.Remove(item)
            End SyncLock
        End Sub

        Public Overloads Overrides Function FindByID(id As Integer) As SharpIssueItem
            SyncLock databaseLock
                ' Nothing from the base lookup is returned unchanged; a found item gets AssignedTo
                ' from one join query.
                Dim item = MyBase.FindByID(id)

                If Not item Is Nothing Then
                    item.AssignedTo = GetUsersByIssue(item.ID)
                End If

                Return item
            End SyncLock
        End Function

        Public Overloads Overrides Function FindAll() As IEnumerable(Of SharpIssueItem)
            SyncLock databaseLock
                ' Each issue costs one extra assignment query, so N issues make N+1 queries, all
                ' while holding the lock.
                Dim aList = MyBase.FindAll

                If Not aList Is Nothing Then
                    For Each item As SharpIssueItem In aList
                        item.AssignedTo = GetUsersByIssue(item.ID)
                    Next
                End If

                Return aList
            End SyncLock
        End Function

        Public Sub ReplaceAssignedUser(replacement As SharpUserItem, removeUser As SharpUserItem)
            SyncLock databaseLock
                Using connection = Me.Connection
                    connection.Open()
                    Dim rowCount As Integer = 0

                    ' Example: if issue 7 is linked to users 3 and 5 and user 5 is replaced by 3,
                    ' this UPDATE leaves two (7, 3) rows, which the next statement collapses.
                    ExecuteNonQuery(connection, "UPDATE SharpUsersToIssues SET UserID = @replaceID WHERE UserID = @targetID", rowCount, New With {.replaceID = replacement.ID, .targetID = removeUser.ID})

                    ' Keeps the lowest rowid of each (IssueID, UserID) pair and deletes the rest,
                    ' across the whole table and not only the pairs just updated.
                    ExecuteNonQuery(connection, "DELETE FROM SharpUsersToIssues WHERE rowid NOT IN (SELECT MIN(rowid) FROM SharpUsersToIssues GROUP BY IssueID, UserID)", rowCount, Nothing)

                End Using
            End SyncLock
        End Sub

        Public Sub AssignUsersToIssue(item As SharpIssueItem, users As List(Of SharpUserItem))
            SyncLock databaseLock
                ' The given list replaces the issue's whole assignment, and an empty list leaves
                ' it unassigned. Each user is inserted by ID with its own statement, so a user
                ' listed twice gets two link rows.
                RemoveAllAssignedUsersForIssue(item.ID)

                Using connection = Me.Connection
                    connection.Open()

                    For Each user As SharpUserItem In users
                        Dim rowCount As Integer = 0
                        ExecuteNonQuery(connection, "INSERT INTO SharpUsersToIssues (UserID, IssueID) VALUES (@userID, @issueID)", rowCount, New With {.userID = user.ID, .issueID = item.ID})
                    Next

                End Using
            End SyncLock
        End Sub

        Public Function GetNumberOfIssuesUserCurrentlyHas(user As SharpUserItem) As Integer
            Dim userIssueCount As Integer = 0

            SyncLock databaseLock
                Using connection = Me.Connection()
                    connection.Open()

                    ' Counts link rows, so a duplicated (IssueID, UserID) pair counts twice.
                    userIssueCount = ExecuteScalar(Of Integer)(connection, "SELECT COUNT(*) FROM SharpUsersToIssues WHERE UserID = @userID", New With {.userID = user.ID})

                End Using
            End SyncLock

            Return userIssueCount
        End Function

        Public Function GetNumberOfIssuesUserWhereNoOtherUsersArePresent(user As SharpUserItem) As Integer
            Dim userIssueCount As Integer = 0
            SyncLock databaseLock
                Using connection = Me.Connection()
                    connection.Open()
                    ' The CTE picks issues with exactly one link row, and the outer count keeps
                    ' those whose single row belongs to this user. Example: issue 4 linked only to
                    ' user 2 counts for user 2, while issue 5 linked to users 2 and 6 counts for
                    ' neither.
                    Dim query As String = "WITH issue_cte (issueID)as (  SELECT IssueID FROM SharpUsersToIssues " & vbTab & "GROUP BY SharpUsersToIssues.IssueID HAVING COUNT(SharpUsersToIssues.IssueID) = 1 )  " &
                                          " SELECT COUNT(*) FROM SharpUsersToIssues WHERE IssueID IN (SELECT * FROM issue_cte) AND UserID = @userId"

                    userIssueCount = ExecuteScalar(Of Integer)(connection, query, New With {.userId = user.ID})
                End Using
            End SyncLock
            Return userIssueCount
        End Function

        Public Function GetIssuesByUsername(user As SharpUserItem) As IEnumerable(Of SharpIssueItem)
            SyncLock databaseLock
                Using connection = Me.Connection()
                    connection.Open()
                    ' Matches on user.ID. Each returned issue then gets its full AssignedTo list,
                    ' including users other than this one.
                    Dim query As String = "SELECT SI.* FROM SharpIssues SI INNER JOIN SharpUsersToIssues SUI on SUI.IssueID = SI.ID WHERE SUI.UserID = @userID"
                    Dim aList = ExecuteQuery(Of SharpIssueItem)(connection, query, New With {.userID = user.ID})

                    For Each item As SharpIssueItem In aList
                        item.AssignedTo = GetUsersByIssue(item.ID)
                    Next

                    Return aList
                End Using
            End SyncLock
        End Function

        ''' <summary>
        ''' Takes databaseLock itself, so it can run from the constructor and also nest inside other
        ''' locked methods on the same thread.
        ''' </summary>
        Private Sub RemoveAllAssignedUsersForIssue(issueID As Integer)
            SyncLock databaseLock
                Using connection As IDbConnection = Me.Connection
                    connection.Open
                    Dim rows As Integer = 0
                    ExecuteNonQuery(connection, "DELETE FROM SharpUsersToIssues WHERE IssueID = @issueID", rows, New With {.issueID = issueID})
                End Using
            End SyncLock
        End Sub

        ''' <summary>
        ''' Takes no lock. Every caller in this class already holds databaseLock when it calls this.
        ''' </summary>
        Private Function GetUsersByIssue(issueID As Integer) As IEnumerable(Of SharpUserItem)
            Using connection As IDbConnection = Me.Connection
                connection.Open()

                Dim query = "SELECT SU.* FROM SharpUsersToIssues SI INNER JOIN SharpUsers SU on SU.ID = SI.UserID WHERE SI.IssueID = @issueID"

                Dim aList = ExecuteQuery(Of SharpUserItem)(connection, query, New With {.issueID = issueID})
                Return aList
            End Using
        End Function

        Private Function GetLastInsertID() As Integer
            Using connection = Me.Connection
                connection.Open()

                Return ExecuteScalar(Of Integer)(connection, "SELECT last_insert_rowid()", Nothing)
            End Using
        End Function

        Private Function GetCurrentIssueID() As Integer
            Using connection = Me.Connection
                connection.Open()

                ' Returns the highest existing issue ID. Add and the constructor check both depend
                ' on this value instead of on last_insert_rowid.
                Return ExecuteScalar(Of Integer)(connection, "SELECT MAX(ID) FROM SharpIssues", Nothing)
            End Using
        End Function

        Private Sub Initialise()
            ' Unlike the rest of the class, this uses GetConnection rather than Connection(). It
            ' passes the SharpDefinition schema to the SQLite translator to resolve against the
            ' file.
            Using connection = New DataAccessLayer.Connection.ConnectionFactory().GetConnection("SQLite", connectionString)

                Dim opTranslator As DBOpTranslatorBase = New SQLiteOPTranslator(connection)

                opTranslator.ResolveSchemaToNewSchema(SharpDefinition.GetSchema)

            End Using
        End Sub

        Public Sub DeleteExpiredIssues(expiryDate As Date)
            SyncLock databaseLock
                Using connection As IDbConnection = Me.Connection()
                    connection.Open()
                    ' Link rows must be deleted first, because their subquery finds expired issues
                    ' in SharpIssues, which the second statement then removes. Both statements
                    ' compare CreatedDate with the date as yyyy-MM-dd text, so both use the same
                    ' cut-off.
                    Dim linkSql As String = "DELETE FROM SharpUsersToIssues WHERE IssueID IN (SELECT ID FROM SharpIssues WHERE CreatedDate < @expiryDate)"
                    Dim sql As String = String.Format("DELETE FROM SharpIssues WHERE CreatedDate < '{0:yyyy-MM-dd}'", expiryDate)
                    Dim rows As Integer = 0
                    ExecuteNonQuery(connection, linkSql, rows, New With {.expiryDate = expiryDate.ToString("yyyy-MM-dd")})
                    ExecuteNonQuery(connection, sql, rows, Nothing)
                End Using
            End SyncLock
        End Sub

    End Class
End Namespace
