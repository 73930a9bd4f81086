' Builds the Sharp database schema by giving a new SchemaParser one instance each of the issues,
' users-to-issues and users table types, then returning the schema it produced.
Imports DataAccessLayer.Models.SchemaParser
Imports DataAccessLayer.Warehousing

Namespace DataAccess.Schema.Sharp
    Module SharpDefinition
        Public Function GetSchema() As DataAccessLayer.Models.Schema.Schema
            Dim sp As New SchemaParser()
            sp.ParseTables(New List(Of ITableObject) From
                           {
                           New SharpIssuesTable(),
                           New SharpUsersToIssuesTable(),
                           New SharpUsersTable()
                           })
            ' Schema is read only after ParseTables has run over all three instances.
            Return sp.Schema
        End Function
    End Module
End Namespace
