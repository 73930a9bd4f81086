' A plain data row for one stored favourite, carrying the integer ID the repository interface
' requires; FavoritesRepository matches rows for removal on User, Browser and FavType.
Imports ApplicationDataDLL.FavouritesData
Imports DataAccessLayer.Repository

Namespace DataAccess.Models
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class FavoriteItem
        Implements IRepositoryItem

        Public Property FriendlyName As String

        Public Property FavType As Favourite_Type

        Public Property User As String

        Public Property Browser As Browser_Type

        Public Property ExtraData As String

        Public Property Favorite As String

        Public Property ID As Integer Implements IRepositoryItem.ID
    End Class
End Namespace
