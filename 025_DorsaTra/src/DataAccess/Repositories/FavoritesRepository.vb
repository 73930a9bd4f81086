' Stores favourites in a SQLite file named favData.iLogData under a folder the caller gives,
' through the generic Repository base. The constructor builds the connection string and then
' brings the file's table in line with the favourites schema, so the table exists before any query
' runs. Connection hands the base class a fresh connection from the factory on each call. Removal
' and lookups both build SimpleQueryOperation filters and run them through the inherited Find.
Imports ApplicationDataDLL.FavouritesData
Imports DataAccessLayer.Connection
Imports DataAccessLayer.Connection.Abstraction
Imports DataAccessLayer.Models.QueueObjects.QueryOperations
Imports DataAccessLayer.Queries.CommandBuilder.Conditions
Imports DataAccessLayer.Repository
Imports DorsaTra.DataAccess.Models
Imports DorsaTra.DataAccess.Schema.Favorites

Namespace DataAccess.Repositories
    Public Class FavoritesRepository
        Inherits Repository(Of FavoriteItem)

        Private ReadOnly connectionString As String

        Public Sub New(fileLocation As String, Optional tableName As String = "Favourites")
            MyBase.New(tableName)

            ' Initialise has to come after this assignment, because it connects using
            ' connectionString.
            connectionString = String.Format("Data Source={0};Version=3", IO.Path.Combine(fileLocation, "favData.iLogData"))
            Initialise()
        End Sub

        Public Overrides Function Connection() As Data.IDbConnection
            Return New ConnectionFactory().GetInactiveConnection("SQLite", connectionString)
        End Function

        ''' <summary>
        ''' Deletes by matching User, Browser and FavType rather than by ID, and removes only the
        ''' first row found; FriendlyName, ExtraData and Favorite play no part in the match.
        ''' </summary>
        Public Overrides Sub Remove(item As FavoriteItem)
            Dim findOperation As New SimpleQueryOperation
            findOperation.Conditions.AddParameter("User", EqualityOperator.Equals)
            findOperation.Conditions.AddParameter("Browser", EqualityOperator.Equals)
            findOperation.Conditions.AddParameter("FavType", EqualityOperator.Equals)
            findOperation.Conditions.LinkParameters(ParameterOperator.AND)
            ' The anonymous type's members take the names User, Browser and FavType, which line up
            ' with the three parameter names added above.
            findOperation.Params = New With {item.User, item.Browser, item.FavType}
            Dim entries = Find(findOperation)
            MyBase.Remove(entries.FirstOrDefault)
        End Sub

        Public Function FindByTypeAndUsername(type As String, Optional username As String = "") As List(Of FavoriteItem)
            Dim findOperation As New SimpleQueryOperation
            ' The grouping keeps the OR together, so the later AND on User restricts both
            ' favourite types. The favg1 and favg2 parameters carry fav1 and fav2.
            findOperation.Conditions.StartParameterGrouping()
            findOperation.Conditions.AddParameter("FavType", EqualityOperator.Equals, "favg1")
            findOperation.Conditions.AddParameter(ParameterOperator.OR)
            findOperation.Conditions.AddParameter("FavType", EqualityOperator.Equals, "favg2")
            findOperation.Conditions.EndParameterGrouping()

            Dim fav1 As Favourite_Type
            Dim fav2 As Favourite_Type
            ' Any type text containing "user" in any letter case, such as "UserFavs", selects the
            ' UFav1/UFav2 pair; anything else, including an empty string, selects Fav1/Fav2.
            If type.ToLower.Contains("user") Then
                fav1 = Favourite_Type.UFav1
                fav2 = Favourite_Type.UFav2
            Else
                fav1 = Favourite_Type.Fav1
                fav2 = Favourite_Type.Fav2
            End If

            ' With an empty or omitted username the User condition is left off, so matching
            ' favourites for every user are returned.
            If Not String.IsNullOrEmpty(username) Then
                findOperation.Conditions.AddParameter(ParameterOperator.AND)
                findOperation.Conditions.AddParameter("User", EqualityOperator.Equals)
                findOperation.Params = New With {.favg1 = fav1, .favg2 = fav2, .User = username}
            Else
                findOperation.Params = New With {.favg1 = fav1, .favg2 = fav2}
            End If

            Return Find(findOperation).ToList
        End Function

        ''' <summary>
        ''' Uses GetConnection rather than the inactive connection that Connection returns, so the
        ''' SQLite translator can resolve the stored table against the FavoritesDefinition schema;
        ''' the Using block disposes the connection afterwards.
        ''' </summary>
        Private Sub Initialise()
            Using connection As Data.IDbConnection = New ConnectionFactory().GetConnection("SQLite", connectionString)
                Dim schemaResolver As DBOpTranslatorBase = New SQLiteOPTranslator(connection)
                schemaResolver.ResolveSchemaToNewSchema(FavoritesDefinition.GetSchema())
            End Using
        End Sub
    End Class
End Namespace
