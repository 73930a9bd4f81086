' Converts favourite records in both directions between the internal Favourite_Data type and the
' repository FavoriteItem model. It copies the browser selection, extra data, favourite value,
' type and friendly name field by field, with no transformation.
Namespace DataAccess.Mappings
Module Favorites

    Public Function InternalToRepo(internal As ApplicationDataDLL.FavouritesData.Favourite_Data) As DorsaTra.DataAccess.Models.FavoriteItem

        Return New DorsaTra.DataAccess.Models.FavoriteItem() With {
            .Browser = internal.m_BrowserSelection,
            .ExtraData = internal.m_FavouriteExData,
            .Favorite = internal.m_FavouriteData,
            .FavType = internal.m_FavouriteType,
            .FriendlyName = internal.m_FavouriteFriendlyName
        }

    End Function

    ''' <summary>
    ''' Mirrors InternalToRepo over the same five fields, so a field added to one direction has to
    ''' be added to the other to survive a round trip.
    ''' </summary>
    Public Function RepoToInternal(repo As DorsaTra.DataAccess.Models.FavoriteItem) As ApplicationDataDLL.FavouritesData.Favourite_Data

        Return New ApplicationDataDLL.FavouritesData.Favourite_Data() With {
            .m_BrowserSelection = repo.Browser,
            .m_FavouriteData = repo.Favorite,
            .m_FavouriteExData = repo.ExtraData,
            .m_FavouriteFriendlyName = repo.FriendlyName,
            .m_FavouriteType = repo.FavType
        }

    End Function

End Module
End Namespace
