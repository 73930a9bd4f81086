Imports ApplicationDataDLL

Namespace DataAccess.DTO
''' <summary>
''' Holds log viewer search criteria, built either empty or from a positional string array whose
''' fields are mapped by index onto search type, term, user, computer, date and time bounds and
''' three extra values. The Has methods let callers skip criteria left blank.
''' </summary>
Public Class LogViewerQuery
    Inherits QueryObjectBase

    Public Property QueryType As LogViewerSearchType
    Public Property SearchTerm As String
    Public Property ExtraData1 As String
    Public Property ExtraData2 As String
    Public Property ExtraData3 As String

    Public Sub New()
    End Sub

    ''' <param name="itemRaw">An array of parameters to search the database with</param>
    Public Sub New(itemRaw() As String)
        ' The array must hold at least 13 items. Indexes 0, 1 and 13 are never read, and the four
        ' date and time strings go to the inherited parser before any other field is set.
        Dim dateStartString As String = itemRaw(4)
        Dim dateEndString As String = itemRaw(5)
        Dim fromTimeOrString As String = itemRaw(8)
        Dim toTimeString As String = itemRaw(9)

        Me.ParseDatetimeFields(dateStartString, dateEndString, fromTimeOrString, toTimeString)

        ' CInt throws on non-numeric text, and the enum cast accepts any integer without checking
        ' that it is a defined member.
        Me.QueryType = CType(CInt(itemRaw(2)), LogViewerSearchType)
        Me.SearchTerm = itemRaw(3)
        Me.User = itemRaw(6)
        Me.Computer = itemRaw(7)
        Me.ExtraData1 = itemRaw(10)
        Me.ExtraData2 = itemRaw(11)
        Me.ExtraData3 = itemRaw(12)
        Dim selectedGroupIdTemp As Integer = 0
        ' A missing or non-numeric group field leaves SelectedGroupId at 0, so SetGroupsList keeps
        ' the full group list.
        If itemRaw.Count > 14 AndAlso Integer.TryParse(itemRaw(14), selectedGroupIdTemp) Then
            Me.SelectedGroupId = selectedGroupIdTemp
        End If
    End Sub

    ''' <summary>
    ''' Null, empty or whitespace-only text such as "  " counts as absent, the same rule the three
    ''' extra-item checks use.
    ''' </summary>
    Public Function HasSearchTerm() As Boolean
        Return Not String.IsNullOrWhiteSpace(Me.SearchTerm)
    End Function

    Public Function HasExtraItem1() As Boolean
        Return Not String.IsNullOrWhiteSpace(Me.ExtraData1)
    End Function

    Public Function HasExtraItem2() As Boolean
        Return Not String.IsNullOrWhiteSpace(Me.ExtraData2)
    End Function

    Public Function HasExtraItem3() As Boolean
        Return Not String.IsNullOrWhiteSpace(Me.ExtraData3)
    End Function

End Class
End Namespace
