' Turns XML-serialised favourite strings into repository items, stores or deletes them for a user
' in a repository opened on the given file location, and reads them back as internal objects
' filtered by type and user. After each add or remove, a change to a desktop-icon or process-start
' favourite raises UpdateClients with the full global list, so listeners get a fresh snapshot
' rather than only the single change.
Imports ApplicationDataDLL.FavouritesData
Imports DorsaTra.DataAccess
Imports DorsaTra.DataAccess.Repositories

Namespace DataAccess

Public Class FavoritesHighLevelAPI

    Public Event UpdateClients(ByVal globals As List(Of Favourite_Data))
    Private repo As FavoritesRepository


    Sub New(ByVal fileLocation As String)
        repo = New FavoritesRepository(fileLocation, "Favourites")

    End Sub


    Public Sub Add(ByVal rawData As String, ByVal username As String)
        Dim repoItem = MarshallStringToRepoObject(rawData)
        repoItem.User = username
        repo.Add(repoItem)

        SignalChanges(repoItem)

    End Sub

    Public Sub Remove(ByVal rawData As String, ByVal username As String)
        Dim repoItem = MarshallStringToRepoObject(rawData)
        repoItem.User = username
        repo.Remove(repoItem)

        SignalChanges(repoItem)

    End Sub

    Public Function GetAllGlobal() As List(Of Favourite_Data)
        Return GetAll("Global")
    End Function

    ''' <summary>
    ''' An empty username is passed unchanged to the repository filter; GetAllGlobal relies on this
    ''' with type "Global".
    ''' </summary>
    Public Function GetAll(ByVal type As String, Optional ByVal username As String = "") As List(Of Favourite_Data)
        Dim response As New List(Of Favourite_Data)

        For Each item In repo.FindByTypeAndUsername(type, username)
            response.Add(Mappings.Favorites.RepoToInternal(item))
        Next

        Return response
    End Function


    Private Sub SignalChanges(ByVal item As Models.FavoriteItem)
        ' Other favourite types change the repository without notifying clients.
        If item.FavType = ApplicationDataDLL.FavouritesData.Favourite_Type.Desktop_Icon _
            Or item.FavType = ApplicationDataDLL.FavouritesData.Favourite_Type.Process_Start Then
            RaiseEvent UpdateClients(GetAllGlobal)
        End If
    End Sub

    Private Function MarshallStringToObject(ByVal rawData As String) As Favourite_Data
        Dim raw = TaltetraCommon.clsXMLSerialise.DeSerialise(rawData, GetType(Favourite_Data))
        ' A Nothing result is returned as Nothing instead of being cast.
        If raw Is Nothing Then Return Nothing
        Return CType(raw, Favourite_Data)
    End Function

    Private Function MarshallStringToRepoObject(ByVal rawData As String) As Models.FavoriteItem
        Return Mappings.Favorites.InternalToRepo(MarshallStringToObject(rawData))

    End Function

End Class

End Namespace
