Namespace DataAccess
    ''' <summary>
    ''' A request to update rows of one table: each ID is "datasource.row", and every row gets the same column values.
    ''' </summary>
    Public Class UpdateDataRequest
        Public Property ID As List(Of String) = New List(Of String)
        Public Property Table As String
        Public Property Parameters As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
    End Class
End Namespace
