' Removes and looks up rows in the SharpUsers table of the same SQLite file the issues repository
' uses, leaving other reads and writes to the base repository. Removing a user also clears that
' user's assignments from SharpUsersToIssues.
Imports DataAccessLayer.Models.QueueObjects.QueryOperations
Imports DataAccessLayer.Queries.CommandBuilder.Conditions
Imports DataAccessLayer.Repository
Imports DorsaTra.DataAccess.Models

Namespace DataAccess.Repositories
    Public Class SharpUserRepository
        Inherits Repository(Of SharpUserItem)

        Private ReadOnly connectionString As String

        Public Sub New(fileLocation As String)
            MyBase.New("SharpUsers")
            connectionString = String.Format("Data Source={0};Version=3", IO.Path.Combine(fileLocation, "sharpData.iLogData"))
        End Sub

        Public Overrides Function Connection() As IDbConnection
            Dim factory = New DataAccessLayer.Connection.ConnectionFactory
            Return factory.GetInactiveConnection("SQLite", connectionString)
        End Function

        Public Overrides Sub Remove(item As SharpUserItem)
            Using dbCon = Me.Connection()
                dbCon.Open()

                Dim affectedRows = 0

                ' Link rows go first so no assignment is left pointing at the removed user ID.
                ' affectedRows is overwritten by each statement and never read.
                ExecuteNonQuery(dbCon, "DELETE FROM SharpUsersToIssues WHERE UserID = @id", affectedRows, New With {.id = item.ID})
                ExecuteNonQuery(dbCon, "DELETE FROM SharpUsers WHERE ID = @id", affectedRows, New With {.id = item.ID})

            End Using
        End Sub

        Public Function GetUserByUsername(username As String) As SharpUserItem
            ' Builds an equality condition on the Username column and returns the first match, or
            ' Nothing when no row has that name.
            Dim op As New SimpleQueryOperation
            op.Conditions.AddParameter("Username", EqualityOperator.Equals)
            op.Params = New With {.Username = username}

            Return Find(op).FirstOrDefault
        End Function

    End Class
End Namespace
