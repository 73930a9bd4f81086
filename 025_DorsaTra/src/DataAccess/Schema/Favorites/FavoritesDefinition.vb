' Builds the schema for the Favourites table by passing one table class to SchemaParser and
' returning the parsed result.
Imports DataAccessLayer.Attributes
Imports DataAccessLayer.Models.Schema
Imports DataAccessLayer.Models.SchemaParser
Imports DataAccessLayer.Warehousing

Namespace DataAccess.Schema.Favorites
    Friend Module FavoritesDefinition

        Public Function GetSchema() As DataAccessLayer.Models.Schema.Schema
            Dim parser As New SchemaParser

            Dim tables = New List(Of ITableObject) From {
                New FavouriteReference
            }

            parser.ParseTables(tables)

            Return parser.Schema
        End Function

    End Module

    ''' <summary>
    ''' The table name comes from the Name attribute, so it is Favourites whatever the class is
    ''' called. ID is the member IIDTable requires.
    ''' </summary>
    <Name("Favourites")>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Friend Class FavouriteReference
        Implements IIDTable

        Public Property ID As Integer Implements IIDTable.ID
        Public Property FriendlyName As String
        Public Property FavType As Integer
        Public Property User As String
        Public Property Browser As Integer
        Public Property ExtraData As String
        Public Property Favorite As String
    End Class

End Namespace
