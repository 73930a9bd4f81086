Namespace DataAccess.Schema.BaseTable
    ''' <summary>
    ''' A table of the log schema by name, with the names of its columns.
    ''' </summary>
    Public Class TableDefinition
        Public Property TableName As String
        Public Property Columns As IEnumerable(Of String)
    End Class
End Namespace
