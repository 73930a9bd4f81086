' Builds the schema for the Groups table by passing one GroupsTable instance to SchemaParser and
' returning the parsed schema.
Imports DataAccessLayer.Models.Schema
Imports DataAccessLayer.Models.SchemaParser
Imports DataAccessLayer.Warehousing
Imports DataAccessLayer.Attributes

Namespace DataAccess.Schema.Groups
    Friend Module GroupsDefinition

        Public Function GetSchema() As DataAccessLayer.Models.Schema.Schema
            Dim parser As New SchemaParser

            Dim tables = New List(Of ITableObject) From {
                New GroupsTable
            }

            parser.ParseTables(tables)

            Return parser.Schema
        End Function

    End Module

    ''' <summary>
    ''' The table name Groups comes from the Name attribute, not the class name. ID satisfies
    ''' IIDTable, and GroupGuid is held as a String.
    ''' </summary>
    <Name("Groups")>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Friend Class GroupsTable
        Implements IIDTable

        Public Property ID As Integer Implements IIDTable.ID
        Public Property GroupGuid As String
        Public Property GroupName As String
        Public Property GroupType As Integer

    End Class
End Namespace
