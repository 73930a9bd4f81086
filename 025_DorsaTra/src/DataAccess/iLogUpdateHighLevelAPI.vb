Imports ApplicationDataDLL.DataAccess
Imports DataAccessLayer.Models.QueueObjects.DataManipulation

Namespace DataAccess
    Public Class iLogUpdateHighLevelAPI

        Public Sub UpdateData(request As UpdateDataRequest)

            ' The whole list is built before anything is queued, so one ID with a non-numeric part
            ' fails the request and nothing is queued.
            Dim operationsCollection As IEnumerable(Of DataOperation) = ConvertRequestToOperations(request)

            For Each operation As DataOperation In operationsCollection
                ProcessUpdate(operation)
            Next

        End Sub

        Private Function ConvertRequestToOperations(ByRef request As UpdateDataRequest) As IEnumerable(Of DataOperation)

            'Iterate through all individual IDs. Group by the datasource and revert back to singular form then
            Dim opertionsColl As New List(Of DataOperation)
            Dim dataSourceGroup As New Dictionary(Of Integer, List(Of Integer))

            'Put the operations in the group
            For Each id In request.ID
                ' An ID is a data source, a dot, then a row, so "3.17" gives source 3, row 17. IDs
                ' without exactly one dot are skipped silently.
                Dim idSplit As String() = id.Split(".")
                If idSplit.Count = 2 Then
                    Dim dataSourceValue As Integer = CInt(idSplit(0))
                    Dim rowValue As Integer = CInt(idSplit(1))

                    'Add a new group if it does not exist yet
                    If Not dataSourceGroup.ContainsKey(dataSourceValue) Then dataSourceGroup.Add(dataSourceValue, New List(Of Integer))

                    'Add to the collection based on the IDs
                    dataSourceGroup(dataSourceValue).Add(rowValue)
                End If
            Next

            'Now create new DataOperations from the collections already grouped and described
            For Each groupValue In dataSourceGroup

                ' Duplicate IDs are not merged, so each one queues its own operation. Every
                ' operation takes the request's table and parameters.
                For Each groupValueIDs In groupValue.Value
                    Dim dataOpObject As New DataOperation With {
                        .DatasourceID = groupValue.Key,
                        .Parameters = request.Parameters,
                        .Table = request.Table,
                        .RowID = groupValueIDs
                    }

                    opertionsColl.Add(dataOpObject)
                Next
            Next

            'Give back the operations found
            Return opertionsColl
        End Function
        Private Sub ProcessUpdate(ByRef operation As DataOperation)
            WarehouseLogs.WHLLayer.QueueOperation(operation, False)
        End Sub

    End Class
End Namespace
