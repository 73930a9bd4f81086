Imports System.Reflection
Imports DataAccessLayer.Models.QueueObjects.QueryOperations

Namespace DataAccess
    Public Class QueryHighLevelAPIBase


        Protected Async Function ExecuteQueryWithLimit(query As SimpleQueryOperation, limit As Integer) As Task(Of IEnumerable(Of Object))

            ' The query must really be a RawQueryOperation, or the cast throws. The limit is also
            ' set on the caller's object.
            CType(query, RawQueryOperation).Limit = limit
            Return Await WarehouseLogs.ExecuteQueryAsync(query)
        End Function

        'Return the serialised response
        Public Function ToSerialisedString(resultsCollection As IEnumerable(Of Object), includeColumnNames As Boolean, removeDuplicates As Boolean, Optional columnDelimiter As String = Chr(1), Optional rowDelimeter As String = Chr(2)) As String
            'Step 0: Return nothing if the results are nothing
            If resultsCollection Is Nothing OrElse resultsCollection.Count = 0 Then Return ""

            'We now need to obtain a common property value accross all of the objects and then serialise each of them accordingly
            Dim rowList As New List(Of String)
            ' Columns come only from the first result's type, so every result is expected to be of
            ' that type.
            Dim qPropInfo As IEnumerable(Of Reflection.PropertyInfo) = GetPropertyInfoCollection(resultsCollection.First.GetType)

            'Step 1: obtain the column name if required
            If includeColumnNames Then
                Dim ColName As IEnumerable(Of String) = GetAllPropertyNames(qPropInfo)
                Dim columnName As String = String.Join(columnDelimiter, ColName.ToArray)
                rowList.Add(columnName)
            End If

            'Step 2: Serialise the data
            'Step 2.1: iterate through each object and employ the attribute sort of approach by obtaining the relevant
            For Each rowObj In resultsCollection
                'Get all the property values
                Dim prpVal As IEnumerable(Of String) = GetAllPropertyValues(rowObj, qPropInfo)

                'Convert all of them to an array and then set the row value
                Dim rowValue As String = String.Join(columnDelimiter, prpVal.ToArray)

                'Determine whether we add the row or not, depending on the duplicate data
                If (Not removeDuplicates) OrElse (Not rowList.Contains(rowValue)) Then rowList.Add(rowValue)
            Next

            'Step 3: Now that we have collected all of the data, serialise the results according to the row delimeter
            Return String.Join(rowDelimeter, rowList.ToArray)
        End Function

        Private Function GetAllPropertyNames(propInfo As IEnumerable(Of System.Reflection.PropertyInfo)) As IEnumerable(Of String)
            'Simply get all property names from the class object
            Dim listCol As New List(Of String)
            For Each oneProp In propInfo
                listCol.Add(oneProp.Name)
            Next

            Return listCol
        End Function

        Private Function GetAllPropertyValues(objValue As Object, propInfo As IEnumerable(Of System.Reflection.PropertyInfo)) As IEnumerable(Of String)
            'Simply get all property values from the class object
            Dim listCol As New List(Of String)
            For Each oneProp In propInfo
                Dim obJ As Object = oneProp.GetValue(objValue, Nothing)
                ' Null and an empty string give the same empty field. Delimiters inside values are
                ' not escaped.
                If obJ Is Nothing Then
                    listCol.Add(String.Empty)
                Else
                    Dim strVal As String = String.Empty

                    ' An enum is written as its number, so a member with value 2 gives "2". Values
                    ' outside the Int32 range throw.
                    If obJ.GetType.IsEnum Then
                        strVal = Convert.ToInt32(obJ).ToString
                    Else
                        ' ToString follows the current culture, so number and date text depends on
                        ' the machine's settings.
                        strVal = obJ.ToString
                    End If

                    listCol.Add(strVal)
                End If
            Next

            Return listCol
        End Function

        'Serialise the result based on the order attribute
        Private Function GetPropertyInfoCollection(sysType As Type) As IEnumerable(Of System.Reflection.PropertyInfo)

            ' Only properties with an OrderAttribute are serialised, sorted by Order. The query is
            ' deferred, so it runs again every time it is enumerated, once per row.
            Return (From prop As System.Reflection.PropertyInfo In sysType.GetProperties Where prop.GetCustomAttribute(GetType(OrderAttribute)) IsNot Nothing _
                Select prop, OrderAttribute = TryCast(prop.GetCustomAttributes(GetType(OrderAttribute), False).SingleOrDefault, OrderAttribute) _
                Order By OrderAttribute.Order Select prop)

        End Function
    End Class
End Namespace
