Namespace DataAccess.DTO
Public Class QueryObjectBase

    Public Property DateStart As Date
    Public Property DateEnd As Date
    Public Property User As String
    Public Property GroupListUserHasAccessTo As List(Of Integer)

    Public Property SelectedGroupId As Integer = 0

    ''' <summary>
    ''' User holds names separated by ChrW(3). "ann" &amp; ChrW(3) &amp; "bob" gives "ann,bob" here
    ''' and two entries in UserList. A Nothing User throws, so check HasUser first.
    ''' </summary>
    Public ReadOnly Property UserListString As String
        Get
            Return Me.User.Replace(ChrW(3), ",")
        End Get
    End Property

    Public ReadOnly Property UserList As String()
        Get
            Return Me.User.Split(ChrW(3))
        End Get
    End Property

    ''' <summary>
    ''' A multiple-values string of computer names to base the search on
    ''' </summary>
    ''' <remarks>If there is more than one value then the string will be delimited by ASCII Char 3</remarks>
    Public Property Computer As String
    Public ReadOnly Property ComputerListString As String
        Get
            Return Me.Computer.Replace(ChrW(3), ",")
        End Get
    End Property
    Public ReadOnly Property ComputerList As String()
        Get
            Return Me.Computer.Split(ChrW(3))
        End Get
    End Property

    ''' <summary>
    ''' Stays True unless ParseDatetimeFields finds no end date.
    ''' </summary>
    Private hasEndDateString As Boolean = True

    ''' <summary>
    ''' A blank end date takes the start date, and blank times become 00:00:00, so a single date
    ''' with no times gives equal DateStart and DateEnd. Strings are parsed with the current
    ''' culture, and an unparseable value leaves Date.MinValue.
    ''' </summary>
    Protected Sub ParseDatetimeFields(dateStartString As String, dateEndString As String, timeStartString As String, timeEndString As String)

        If String.IsNullOrWhiteSpace(dateEndString) Then
            dateEndString = dateStartString 'MAKE END DATE SAME AS START DATE AND WHEN WE COMPARE LATER THEY WILL MATCH
            hasEndDateString = False
        End If

        If String.IsNullOrWhiteSpace(timeStartString) Then timeStartString = "00:00:00"
        If String.IsNullOrWhiteSpace(timeEndString) Then timeEndString = "00:00:00"

        Dim queryDateString As String = String.Format("{0} {1}", dateStartString, timeStartString)
        Date.TryParse(queryDateString, Me.DateStart)

        queryDateString = String.Format("{0} {1}", dateEndString, timeEndString)
        Date.TryParse(queryDateString, Me.DateEnd)

    End Sub

    Public Function HasComputer() As Boolean
        Return Not String.IsNullOrWhiteSpace(Me.Computer)
    End Function

    ''' <summary>
    ''' Throws when Computer is Nothing, so call HasComputer first.
    ''' </summary>
    Public Function HasMultipleComputer() As Boolean
        Return Me.Computer.Contains(ChrW(3))
    End Function

    Public Function HasUser() As Boolean
        Return Not String.IsNullOrWhiteSpace(Me.User)
    End Function

    Public Function DateStartAndDateEndMatch() As Boolean
        Return Me.DateStart = Me.DateEnd
    End Function

    Public Function HasMultipleUser() As Boolean
        Return Me.User.Contains(ChrW(3))
    End Function

    Public Function HasEndDate() As Boolean
        Return Me.hasEndDateString
    End Function

    ''' <summary>
    ''' <para>Cross-checks 'groupIdList' with 'SelectedGroupId'.</para>
    ''' <para>If SelectedGroupId is less than 1 then no checking is done. GroupListUserHasAccessTo is set to groupIdList.</para>
    ''' <para>If SelectedGroupId has been set then it is checked against groupIdList, GroupListUserHasAccessTo is set to a list containing only SelectedGroupId</para>
    ''' </summary>
    ''' <param name="groupIdList"></param>
    ''' <returns>False is SelectedGroupId is not 0 and groupIdList does not contain SelectedGroupId.</returns>
    Public Function SetGroupsList(groupIdList As List(Of Integer)) As Boolean
        ' A value below 1 means no group was chosen, so the whole list is kept as given, even if
        ' it is Nothing.
        If Me.SelectedGroupId < 1 Then
            Me.GroupListUserHasAccessTo = groupIdList
            Return True
        End If

        If groupIdList IsNot Nothing AndAlso groupIdList.Contains(Me.SelectedGroupId) = False Then
            Return False
        End If

        Me.GroupListUserHasAccessTo = New List(Of Integer) From {Me.SelectedGroupId}
        Return True
    End Function

    Public Function HasGroupList() As Boolean
        If Me.GroupListUserHasAccessTo Is Nothing OrElse Me.GroupListUserHasAccessTo.Count = 0 Then Return False
        Return True
    End Function

End Class
End Namespace
