' Builds the SQL text behind each named log-viewer query and stores it in ComplexQueryStore under
' the name held in a matching constant. RegisterProcedures calls every private builder once. Each
' builder creates a ComplexQuery from a name constant, attaches one SQL command and registers it.
' Most builders read the same six log tables, either by joining per-table SELECTs from
' GetTableList with UNION or by spelling the tables out with UNION ALL. The "ForGroups" builders
' narrow rows to those whose CommonId is mapped, through GroupToCommonId, to a GroupId in a
' caller-supplied list.
Imports DataAccessLayer
Imports DataAccessLayer.Parameters
Imports DataAccessLayer.Queries.ComplexQueries

Namespace DataAccess.StoredProcedures
''' <summary>
''' Holds only constants and registration code, with no state between calls; a name constant is
''' backed by a query only after RegisterProcedures has run its builder.
''' </summary>
Friend Module LogViewerProcedures
#Region " User Specific Procedures "

    ''' <summary>
    ''' Gets all Usernames (Usernames only) for a specific date
    ''' </summary>
    ''' <param name="SP_GetAllUsersForDate">Username in string format</param>
    ''' <remarks>Dapper cannot map fields properly, we parse them manually into string </remarks>
    Public Const SP_GetAllUsersForDate As String = "sp_GetAllUsersForDate"

    ''' <summary>
    ''' Gets all computers (Hostname only) for a specific date
    ''' </summary>
    ''' <param name="SP_GetAllComputersForDate">Hostname in string format</param>
    ''' <remarks>Dapper cannot map fields properly, we parse them manually into string </remarks>
    Public Const SP_GetAllComputersForDate As String = "sp_GetAllComputersForDate"

    ''' <summary>
    ''' Gets all computers (Hostname only) for a specific date
    ''' </summary>
    ''' <param name="SP_GetAllComputersForUserAndDate">Hostname in string format</param>
    ''' <remarks>Dapper cannot map fields properly, we parse them manually into string </remarks>
    Public Const SP_GetAllComputersForUserAndDate As String = "sp_GetAllComputersForUserAndDate"

    ''' <summary>
    ''' Gets all users (Username only) for a specific computer and date
    ''' </summary>
    ''' <param name="SP_GetAllUsersForComputerAndDate">Username in string format</param>
    ''' <remarks>Dapper cannot map fields properly, we parse them manually into string </remarks>
    Public Const SP_GetAllUsersForComputerAndDate As String = "sp_GetAllUsersForComputerAndDate"

    ''' <summary>
    ''' Gets all user data (Datelog, Timelog, Hostname, Username, Details) for a specific date and user
    ''' </summary>
    ''' <param name="DSP_GetAllDataForUserAndDate">Dapper XML resolves this automatically into an array of UserData classes</param>
    Public Const DSP_GetAllDataForUserAndDate As String = "ds_sp_GetAllDataForUserAndDate"

    ''' <summary>
    ''' Gets all summary of the violation history with details (Date, Time, Computer, PolicyApplied, Trigger, Policy, Definitioon) by date range and user
    ''' </summary>
    ''' <param name="SP_GetViolationSessionHistoryForUser">Dapper XML resolves this automatically into an array of ViolationSessionHistoryForUser classes</param>
    Public Const SP_GetViolationSessionHistoryForUser As String = "sp_GetViolationSessionHistoryForUser"

#End Region

    ''' <summary>
    ''' Registered under this string value; the builder for it takes no parameters.
    ''' </summary>
    Public Const SP_GetAllCaptureVideoFilenames As String = "sp_GetAllCaptureVideoFilenames"
    ''' <summary>
    ''' The stored key is the string value, which reads "sp_GetAllDatesForUser" in the singular, so
    ''' callers must look it up through this constant rather than retyping the name.
    ''' </summary>
    Public Const SP_GetAllDatesForUsers As String = "sp_GetAllDatesForUser"
    Public Const SP_GetAllDatesForComputers As String = "sp_GetAllDatesForComputers"
    ''' <summary>
    ''' The constant name and the stored key differ here as well ("sp_GetAllDistinctDates"), so the
    ''' key is the string, not the identifier.
    ''' </summary>
    Public Const SP_GetAllDates As String = "sp_GetAllDistinctDates"
    ''' <summary>
    ''' Gets all user for all dates (Username only)
    ''' </summary>
    ''' <param name="SP_GetAllUsernamesForAllDates">Username in string format</param>
    ''' <remarks>Dapper cannot map fields properly, we parse them manually into string </remarks>
    Public Const SP_GetAllUsernamesForAllDates As String = "sp_GetAllUsernamesForAllDates"

    ''' <summary>
    ''' Gets all computer for all dates (Hostname only)
    ''' </summary>
    ''' <param name="SP_GetAllComputersForAllDates">Hostname in string format</param>
    ''' <remarks>Dapper cannot map fields properly, we parse them manually into string </remarks>
    Public Const SP_GetAllComputersForAllDates As String = "sp_GetAllComputersForAllDates"

#Region " Group Specific "

    Public Const SP_GetAllDatesForGroups As String = "sp_GetAllDatesForGroups"

    ''' <summary>
    ''' Stored under "sp_GetAllDistinctDatesByGroups"; its query reads dates from GroupToCommonId
    ''' alone.
    ''' </summary>
    Public Const SP_GetAllDatesByGroups As String = "sp_GetAllDistinctDatesByGroups"

    Public Const SP_GetAllUsersForDateForGroups As String = "sp_GetAllUsersForDateForGroups"


    Public Const SP_GetAllComputersForDateForGroups As String = "sp_GetAllComputersForDateForGroups"


    Public Const SP_GetAllComputersForUserAndDateForGroups As String = "sp_GetAllComputersForUserAndDateForGroups"


    Public Const SP_GetAllUsersForComputerAndDateForGroups As String = "sp_GetAllUsersForComputerAndDateForGroups"


    Public Const SP_GetAllUsernamesForAllDatesForGroups As String = "sp_GetAllUsernamesForAllDatesForGroups"


    Public Const SP_GetAllComputersForAllDatesForGroups As String = "sp_GetAllComputersForAllDatesForGroups"


    ''' <summary>
    ''' The stored key uses the singular "User" even though the constant says "Users".
    ''' </summary>
    Public Const SP_GetAllDatesForUsersForGroups As String = "sp_GetAllDatesForUserForGroups"


    Public Const SP_GetAllDatesForComputersForGroups As String = "sp_GetAllDatesForComputersForGroups"


    Public Const DSP_GetAllDataForUserAndDateForGroups As String = "ds_sp_GetAllDataForUserAndDateForGroups"

    Public Const SP_GetViolationSessionHistoryForUserForGroups As String = "sp_GetViolationSessionHistoryForUserForGroups"

#End Region


#Region " Group for All Computers Stored Procedures "

    Public Const DSP_GetAllDataForGroupAndDate As String = "ds_sp_GetAllDataForGroupAndDate"

#End Region

    ''' <summary>
    ''' Runs every builder once, so each constant above gets exactly one registered command; a new
    ''' constant needs its builder added here or its name will have no query behind it.
    ''' </summary>
    Public Sub RegisterProcedures()
        GetAllCaptureVideoFilenames()
        GetAllDatesForUsers()
        GetAllDatesForComputers()
        GetAllDistinctDates()
        GetAllUsernamesForAllDates()

        GetAllComputersForAllDates()
        GetAllUsersForDate()
        GetAllComputersForDate()
        GetAllComputersForUserAndDate()
        GetAllUsersForComputerAndDate()
        GetAllUserDataForDate()
        GetViolationSummaryForUser()

        GetAllDatesForGroups()
        GetAllDistinctDatesForGroups()
        GetAllUsersForDateForGroups()
        GetAllComputersForDateForGroups()
        GetAllComputersForUserAndDateForGroups()
        GetAllUsersForComputerAndDateForGroups()
        GetAllUsernamesForAllDatesForGroups()
        GetAllComputersForAllDatesForGroups()
        GetAllDatesForUsersForGroups()
        GetAllDatesForComputersForGroups()
        GetAllUserDataForDateForGroups()
        GetViolationSummaryForUserForGroups()

        GetAllDataForGroupAndDate()
    End Sub

    ''' <summary>
    ''' Returns the distinct calendar days on which any of the listed users has a record in any log
    ''' table.
    ''' </summary>
    Private Sub GetAllDatesForUsers()
        Dim sp As New ComplexQuery(SP_GetAllDatesForUsers)


        ' GetTableList gives six names, so the final command is six SELECTs joined by five " UNION
        ' " separators.
        Dim tableNames As IEnumerable(Of String) = GetTableList()

        Dim listOfCmds As New List(Of String)
        For Each tableName As String In tableNames
            ' strftime('%Y-%m-%d', ...) cuts each timestamp down to its day, so several records on
            ' one day collapse to one DateOfLog; @users is bound to a list of usernames for the IN
            ' test.
            listOfCmds.Add(String.Format("SELECT DISTINCT(strftime('%Y-%m-%d', DateOfRecord)) as 'DateOfLog' FROM {0} WHERE User IN @users ", tableName))
        Next
        ' UNION, unlike UNION ALL, also removes a day that appears in more than one table, so each
        ' day is returned once overall.
        sp.AddGenericCommand(String.Join(" UNION ", listOfCmds.ToArray()))
        ComplexQueryStore.AddProcedure(sp)
    End Sub

    ''' <summary>
    ''' Returns distinct days for the listed users, limited to records mapped to the listed groups.
    ''' </summary>
    Private Sub GetAllDatesForUsersForGroups()

        Dim sp As New ComplexQuery(SP_GetAllDatesForUsersForGroups)


        Dim tableNames As IEnumerable(Of String) = GetTableList()

        ' The day comes from GroupToCommonId's own DateOfRecord, and the inner UNION ALL only
        ' gathers CommonIds for the IN test, where duplicate ids make no difference; a row counts
        ' only if its CommonId belongs to one of the users and its GroupId is in @groupid.
        Dim query As String = "Select DISTINCT(strftime('%Y-%m-%d', DateOfRecord)) as DateOfLog FROM GroupToCommonId WHERE GroupTocommonId.GroupId in @groupid AND CommonId in (select CommonId from ApplicationLogs WHERE User IN @users union all select CommonId from WindowLogs WHERE User IN @users union all select CommonId from PrintLogs WHERE User IN @users union all select CommonId from ViolationLogs WHERE User IN @users union all select CommonId from WebsiteLogs WHERE User IN @users union all select CommonId from DeleteLogs WHERE User IN @users )"
        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)
    End Sub

    ''' <summary>
    ''' Lists each distinct video path stored against violations, over all users and all dates.
    ''' </summary>
    Private Sub GetAllCaptureVideoFilenames()
        Dim sp As New ComplexQuery(SP_GetAllCaptureVideoFilenames)

        Dim query As String
        query = "Select DISTINCT VideoLocation FROM ViolationLogs"
        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)
    End Sub

    Private Sub GetAllDatesForComputers()
        Dim sp As New ComplexQuery(SP_GetAllDatesForComputers)


        Dim tableNames As IEnumerable(Of String) = GetTableList()

        Dim listOfCmds As New List(Of String)
        For Each tableName As String In tableNames
            ' Each per-table SELECT yields one DateOfLog column, which keeps the UNION parts the
            ' same width.
            listOfCmds.Add(String.Format("SELECT DISTINCT(strftime('%Y-%m-%d', DateOfRecord)) as 'DateOfLog' FROM {0} WHERE Hostname IN @hostnames ", tableName))
        Next
        sp.AddGenericCommand(String.Join(" UNION ", listOfCmds.ToArray()))
        ComplexQueryStore.AddProcedure(sp)
    End Sub

    ''' <summary>
    ''' Group-restricted version of GetAllDatesForComputers, built on GroupToCommonId in the same
    ''' way as GetAllDatesForUsersForGroups.
    ''' </summary>
    Private Sub GetAllDatesForComputersForGroups()

        Dim sp As New ComplexQuery(SP_GetAllDatesForComputersForGroups)

        ' Dates are taken from GroupToCommonId rows whose CommonId occurs in any log table for the
        ' listed hostnames and whose GroupId is in @groupid.
        Dim query As String = "Select DISTINCT(strftime('%Y-%m-%d', DateOfRecord)) as DateOfLog FROM GroupToCommonId WHERE GroupTocommonId.GroupId in @groupid AND CommonId in (select CommonId from ApplicationLogs WHERE Hostname IN @hostnames union all select CommonId from WindowLogs WHERE Hostname IN @hostnames union all select CommonId from PrintLogs WHERE Hostname IN @hostnames union all select CommonId from ViolationLogs WHERE Hostname IN @hostnames union all select CommonId from WebsiteLogs WHERE Hostname IN @hostnames union all select CommonId from DeleteLogs WHERE Hostname IN @hostnames )"
        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)
    End Sub

    ''' <summary>
    ''' Returns every distinct day found in any log table, with no filter at all.
    ''' </summary>
    Private Sub GetAllDistinctDates()
        Dim sp As New ComplexQuery(SP_GetAllDates)


        Dim tableNames As IEnumerable(Of String) = GetTableList()

        Dim listOfCmds As New List(Of String)
        For Each tableName As String In tableNames
            ' With no WHERE clause each part scans its whole table; UNION then merges the six day
            ' lists into one list without repeats.
            listOfCmds.Add(String.Format("SELECT DISTINCT(strftime('%Y-%m-%d', DateOfRecord)) as 'DateOfLog' FROM {0} ", tableName))
        Next
        sp.AddGenericCommand(String.Join(" UNION ", listOfCmds.ToArray()))
        ComplexQueryStore.AddProcedure(sp)
    End Sub

    ''' <summary>
    ''' Reads days straight from GroupToCommonId for the listed groups without touching the log
    ''' tables, so only days that have a group mapping are returned.
    ''' </summary>
    Private Sub GetAllDistinctDatesForGroups()

        Dim sp As New ComplexQuery(SP_GetAllDatesByGroups)

        Dim query As String = " SELECT DISTINCT(strftime('%Y-%m-%d', DateOfRecord)) as 'DateOfLog' from  GroupToCommonId  WHERE GroupId in @groupid"

        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)

    End Sub

    ''' <summary>
    ''' Produces join text that attaches GroupToCommonId rows by CommonId; for "ld" it gives " inner
    ''' join GroupToCommonId on GroupToCommonId.CommonId = ld.CommonID ". The argument is pasted in
    ''' as text, so it must be a table name or alias already present in the query.
    ''' </summary>
    Private Function GetJoinWithGroupTableClause(ByVal tableName As String) As String
        ' A CommonId mapped to several of the requested groups matches several GroupToCommonId
        ' rows, so the joined result repeats that record once per matching group.
        Return String.Format(" inner join GroupToCommonId on GroupToCommonId.CommonId = {0}.CommonID ", tableName)
    End Function

    ''' <summary>
    ''' String.Format with no arguments returns the text unchanged; callers AND this onto a WHERE
    ''' that already has a join to GroupToCommonId.
    ''' </summary>
    Private Function GetWhereInListOfGroupsClause() As String
        Return String.Format(" GroupToCommonId.GroupId in @groupid")
    End Function

    ''' <summary>
    ''' Returns every distinct username found in any log table, over all dates.
    ''' </summary>
    Private Sub GetAllUsernamesForAllDates()
        Dim sp As New ComplexQuery(SP_GetAllUsernamesForAllDates)


        Dim tableNames As IEnumerable(Of String) = GetTableList()

        Dim listOfCmds As New List(Of String)
        For Each tableName As String In tableNames
            ' The column is aliased 'Username' in every part, so the UNION result has one column
            ' under that name.
            listOfCmds.Add(String.Format("SELECT DISTINCT(User) as 'Username' FROM {0} ", tableName))
        Next
        sp.AddGenericCommand(String.Join(" UNION ", listOfCmds.ToArray()))
        ComplexQueryStore.AddProcedure(sp)
    End Sub

    Private Sub GetAllUsernamesForAllDatesForGroups()


        Dim sp As New ComplexQuery(SP_GetAllUsernamesForAllDatesForGroups)


        ' UNION ALL keeps each (User, CommonId) pair, so the outer WHERE can test every record's
        ' CommonId before DISTINCT reduces the list to unique names.
        Dim query As String = "SELECT DISTINCT(User) AS Username FROM ( " &
            " select User, CommonId from ApplicationLogs " &
            "	 union all " &
            " select User, CommonId from WindowLogs " &
            "	 union all " &
            " select User, CommonId from PrintLogs " &
            "	 union all " &
            " select User, CommonId from ViolationLogs " &
            "	 union all " &
            " select User, CommonId from WebsiteLogs " &
            "	 union all " &
            " select User, CommonId from DeleteLogs )" &
            " WHERE CommonID in" &
            " ( SELECT CommonID from GroupTocommonId where GroupId in @groupId)"

        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)

    End Sub

    ''' <summary>
    ''' Returns every distinct hostname in any log table, aliased 'Computername'.
    ''' </summary>
    Private Sub GetAllComputersForAllDates()
        Dim sp As New ComplexQuery(SP_GetAllComputersForAllDates)

        Dim tableNames As IEnumerable(Of String) = GetTableList()

        Dim listOfCmds As New List(Of String)
        For Each tableName As String In tableNames
            listOfCmds.Add(String.Format("SELECT DISTINCT(Hostname) as 'Computername' FROM {0} ", tableName))
        Next
        sp.AddGenericCommand(String.Join(" UNION ", listOfCmds.ToArray()))
        ComplexQueryStore.AddProcedure(sp)
    End Sub

    ''' <summary>
    ''' Group-restricted hostname list, built the same way as GetAllUsernamesForAllDatesForGroups
    ''' but on Hostname.
    ''' </summary>
    Private Sub GetAllComputersForAllDatesForGroups()
        Dim sp As New ComplexQuery(SP_GetAllComputersForAllDatesForGroups)


        ' The outer DISTINCT, not the UNION ALL, removes repeated hostnames, after the CommonId
        ' test has kept only records in the @groupid groups.
        Dim query As String = "SELECT DISTINCT(Hostname) AS Computername FROM (" &
            " select Hostname, CommonId from ApplicationLogs " &
            " 	union all " &
            " select Hostname, CommonId from WindowLogs " &
            "	 union all " &
            " select Hostname, CommonId from PrintLogs " &
            "	 union all " &
            " select Hostname, CommonId from ViolationLogs " &
            "	 union all " &
            " select Hostname, CommonId from WebsiteLogs " &
            "	 union all " &
            " select Hostname, CommonId from DeleteLogs )" &
            " WHERE CommonID in " &
            " ( SELECT CommonID from GroupTocommonId where GroupId in @groupid ) "

        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)

    End Sub

    Private Sub GetAllUsersForDate()
        Dim sp As New ComplexQuery(SP_GetAllUsersForDate)
        Dim tableNames As IEnumerable(Of String) = GetTableList()

        Dim listOfCmds As New List(Of String)
        For Each tableName As String In tableNames
            ' DATE(@dateOfLog) and DATE(@dateOfLog, '+1 day') give the day and the next day as
            ' 'YYYY-MM-DD'; BETWEEN includes both ends, so the range runs from the start of the
            ' requested day up to the next day's date value.
            listOfCmds.Add(String.Format("SELECT DISTINCT(User) as 'Username' FROM {0} WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' )", tableName))
        Next
        sp.AddGenericCommand(String.Join(" UNION ", listOfCmds.ToArray()))
        ComplexQueryStore.AddProcedure(sp)
    End Sub

    ''' <summary>
    ''' Group-restricted users-for-a-day query; the CTE ld lists (User, CommonId) pairs from the six
    ''' tables for that day.
    ''' </summary>
    Private Sub GetAllUsersForDateForGroups()
        Dim sp As New ComplexQuery(SP_GetAllUsersForDateForGroups)

        ' DISTINCT inside each branch only removes repeats within one table, and UNION ALL keeps
        ' repeats across tables; the final SELECT applies DISTINCT again after the group join.
        Dim query As String = "with ld (User, CommonId) as" &
            " (select DISTINCT(User) as 'Username', CommonId from ApplicationLogs where DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' )" &
            " union all" &
            " select DISTINCT(User) as 'Username', CommonId from WindowLogs where DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' )" &
            " union all" &
            " select DISTINCT(User) as 'Username', CommonId from PrintLogs where DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' )" &
            " union all" &
            " select DISTINCT(User) as 'Username', CommonId from ViolationLogs where DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' )" &
            " union all" &
            " select DISTINCT(User) as 'Username', CommonId from WebsiteLogs where DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' )" &
            " union all" &
            " select DISTINCT(User) as 'Username', CommonId from DeleteLogs where DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' )" &
            ") select DISTINCT(User) as 'Username' from ld inner join GroupToCommonId on GroupTocommonId.CommonId = ld.CommonId WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND GroupTocommonId.GroupId in @groupid"
        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)

    End Sub

    ''' <summary>
    ''' Returns the distinct hostnames with any record on the requested day, aliased 'ComputerName'.
    ''' </summary>
    Private Sub GetAllComputersForDate()
        Dim sp As New ComplexQuery(SP_GetAllComputersForDate)
        Dim tableNames As IEnumerable(Of String) = GetTableList()

        Dim listOfCmds As New List(Of String)
        For Each tableName As String In tableNames
            ' {0} appears twice in the format string, so the table name also qualifies
            ' DateOfRecord, e.g. "ApplicationLogs.DateOfRecord".
            listOfCmds.Add(String.Format("SELECT DISTINCT(Hostname) as 'ComputerName' FROM {0} WHERE {0}.DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' )", tableName))
        Next
        sp.AddGenericCommand(String.Join(" UNION ", listOfCmds.ToArray()))
        ComplexQueryStore.AddProcedure(sp)
    End Sub

    ''' <summary>
    ''' Group-restricted hostnames for one day; a record must fall on the day in its own table, and
    ''' its CommonId must also have a GroupToCommonID row on that day in a listed group.
    ''' </summary>
    Private Sub GetAllComputersForDateForGroups()


        Dim sp As New ComplexQuery(SP_GetAllComputersForDateForGroups)

        ' Each branch renames Hostname to ComputerName, which is the name the outer DISTINCT reads
        ' from the unnamed subquery.
        Dim query As String = "SELECT DISTINCT(ComputerName) " &
            "FROM (SELECT Hostname as 'ComputerName', CommonId from ApplicationLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) " &
            "union all SELECT Hostname as 'ComputerName', CommonId from WindowLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) " &
            "union all SELECT Hostname as 'ComputerName', CommonId from PrintLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) " &
            "union all SELECT Hostname as 'ComputerName', CommonId from ViolationLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) " &
            "union all SELECT Hostname as 'ComputerName', CommonId from WebsiteLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) " &
            "union all SELECT Hostname as 'ComputerName', CommonId from DeleteLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) )" &
            " WHERE CommonID IN (" &
            " SELECT CommonID" &
            " from GroupToCommonID WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' )" &
            " AND GroupId IN @groupid )"
        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)
    End Sub

    Private Sub GetAllComputersForUserAndDate()
        Dim sp As New ComplexQuery(SP_GetAllComputersForUserAndDate)
        Dim tableNames As IEnumerable(Of String) = GetTableList()

        Dim listOfCmds As New List(Of String)
        For Each tableName As String In tableNames
            ' User is compared with = rather than IN, so @username is a single value; a null value
            ' matches no rows.
            listOfCmds.Add(String.Format("SELECT DISTINCT(Hostname) as 'ComputerName' FROM {0} WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND User = @username", tableName))
        Next
        sp.AddGenericCommand(String.Join(" UNION ", listOfCmds.ToArray()))
        ComplexQueryStore.AddProcedure(sp)
    End Sub


    ''' <summary>
    ''' Group-restricted version of GetAllComputersForUserAndDate, with the same day-and-group test
    ''' on GroupToCommonID as GetAllComputersForDateForGroups.
    ''' </summary>
    Private Sub GetAllComputersForUserAndDateForGroups()

        Dim sp As New ComplexQuery(SP_GetAllComputersForUserAndDateForGroups)

        Dim query As String = "SELECT DISTINCT(ComputerName) FROM (SELECT Hostname as 'ComputerName', CommonId from ApplicationLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND User = @username" &
            " union all SELECT Hostname as 'ComputerName', CommonId from WindowLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND User = @username" &
            " union all SELECT Hostname as 'ComputerName', CommonId from PrintLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND User = @username" &
            " union all SELECT Hostname as 'ComputerName', CommonId from ViolationLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND User = @username" &
            " union all SELECT Hostname as 'ComputerName', CommonId from WebsiteLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND User = @username" &
            " union all SELECT Hostname as 'ComputerName', CommonId from DeleteLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND User = @username )" &
            " WHERE CommonID IN" &
            " ( SELECT CommonID from GroupToCommonID WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND GroupId IN @groupid )"

        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)
    End Sub

    Private Sub GetAllUsersForComputerAndDate()
        Dim sp As New ComplexQuery(SP_GetAllUsersForComputerAndDate)
        Dim tableNames As IEnumerable(Of String) = GetTableList()

        Dim listOfCmds As New List(Of String)
        For Each tableName As String In tableNames
            listOfCmds.Add(String.Format("SELECT DISTINCT(User) as 'Username' FROM {0} WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND Hostname = @computer", tableName))
        Next
        sp.AddGenericCommand(String.Join(" UNION ", listOfCmds.ToArray()))
        ComplexQueryStore.AddProcedure(sp)

    End Sub


    ''' <summary>
    ''' Group-restricted version of GetAllUsersForComputerAndDate; a record counts only if its
    ''' CommonId has a GroupToCommonID row on that day in one of the listed groups.
    ''' </summary>
    Private Sub GetAllUsersForComputerAndDateForGroups()

        Dim sp As New ComplexQuery(SP_GetAllUsersForComputerAndDateForGroups)

        ' Each branch aliases User as 'Username' so the outer DISTINCT can name that column of the
        ' subquery.
        Dim query As String = "SELECT DISTINCT(Username)" &
            " FROM (SELECT User as 'Username', CommonId from ApplicationLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND Hostname = @computer" &
            " union all SELECT User as 'Username', CommonId from WindowLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND Hostname = @computer" &
            " union all SELECT User as 'Username', CommonId from PrintLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND Hostname = @computer" &
            " union all SELECT User as 'Username', CommonId from ViolationLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND Hostname = @computer" &
            " union all SELECT User as 'Username', CommonId from WebsiteLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND Hostname = @computer" &
            " union all SELECT User as 'Username', CommonId from DeleteLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND Hostname = @computer )" &
            " WHERE CommonID IN ( SELECT CommonID from GroupToCommonID WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND GroupId IN @groupid )"

        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)

    End Sub

    ''' <summary>
    ''' Builds one merged timeline of every kind of log record for a day, optionally narrowed to a
    ''' user and a computer, with a Type label per row.
    ''' </summary>
    Private Sub GetAllUserDataForDate()
        Dim sp As New ComplexQuery(DSP_GetAllDataForUserAndDate)
        ' Shared select-list text inserted as {1} in every branch: the day and the time of day
        ' split out of DateOfRecord, plus hostname and user.
        Dim selectData As String = "strftime('%Y-%m-%d', DateOfRecord) as 'DateOfLog', strftime('%H:%M:%S', DateOfRecord) as 'TimeOfLog', Hostname, User as 'Username' "

        ' A null @user or @computer makes its "is null" test true, which switches that filter off;
        ' for example @user null with @computer set returns every user's records on that computer
        ' for the day. String.Format has no placeholders here, so the text is unchanged.
        Dim whereClause As String = String.Format("WHERE DateOfRecord BETWEEN DATE( @dateOflog ) AND DATE( @dateOflog , '+1 day' )" &
                            " AND (User = @user OR @user is null)" &
                            " AND (Hostname = @computer OR @computer is null)")

        ' Every branch yields eight columns in the order of the ld column list, as UNION ALL
        ' requires equal widths. The table-specific text (Path, DocumentTitle, Reason, URL or
        ' WindowCaption) lands in Details, and only violations fill Screenshot and Video, with ''
        ' elsewhere. The list also renames Hostname to ComputerName.
        Dim query As String = String.Format("WITH ld (Type, DateOfLog, TimeOfLog, ComputerName, Username, Details, Screenshot, Video) AS ( SELECT 'Application' AS Type, {1}, Path AS Details, '' as Screenshot, '' as Video FROM ApplicationLogs {0} " &
                                           " UNION ALL SELECT 'Delete', {1}, Path, '', '' FROM  DeleteLogs {0} " &
                                           " UNION ALL SELECT 'Print', {1}, DocumentTitle, '', '' FROM PrintLogs {0} " &
                                           " UNION ALL SELECT 'Violation', {1}, Reason, ScreenshotLocation, VideoLocation FROM ViolationLogs {0} " &
                                           " UNION ALL SELECT 'Website', {1}, URL, '', '' FROM WebsiteLogs {0}" &
                                           " UNION ALL SELECT 'Window', {1}, WindowCaption, '', '' FROM WindowLogs {0} " &
                                           " ) SELECT ld.Type as 'Type', ld.DateOfLog as 'DateOfLog', ld.TimeOfLog as 'TimeOfLog', ld.ComputerName as 'ComputerName', " &
                                           " ld.Username as 'Username', ld.Details as 'Details', ld.Screenshot as 'Screenshot', ld.Video as 'Video' FROM ld",
                                           whereClause,
                                           selectData)
        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)
    End Sub


    ''' <summary>
    ''' Group-restricted form of GetAllUserDataForDate, with CommonId carried through ld so the rows
    ''' can be joined to GroupToCommonId.
    ''' </summary>
    Private Sub GetAllUserDataForDateForGroups()
        Dim sp As New ComplexQuery(DSP_GetAllDataForUserAndDateForGroups)
        ' Adds CommonId to the shared column list, which gives the CTE nine columns and puts
        ' CommonId sixth in its column list.
        Dim selectData As String = "strftime('%Y-%m-%d', DateOfRecord) as 'DateOfLog', strftime('%H:%M:%S', DateOfRecord) as 'TimeOfLog', Hostname, User as 'Username', CommonId "

        Dim whereClause As String = String.Format("WHERE DateOfRecord BETWEEN DATE( @dateOflog ) AND DATE( @dateOflog , '+1 day' )" &
                            " AND (User = @user OR @user is null)" &
                            " AND (Hostname = @computer OR @computer is null)")

        ' {2} and {3} add the group join on ld and the GroupId filter. ld has no DateOfRecord
        ' column, so the outer date test reads GroupToCommonId.DateOfRecord. A record in more than
        ' one listed group comes back once per group.
        Dim query As String = String.Format("WITH ld (Type, DateOfLog, TimeOfLog, ComputerName, Username, CommonId, Details, Screenshot, Video) AS ( SELECT 'Application' AS Type, {1}, Path AS Details, '' as Screenshot, '' as Video FROM ApplicationLogs {0} " &
                                           " UNION ALL SELECT 'Delete', {1}, Path, '', '' FROM  DeleteLogs {0} " &
                                           " UNION ALL SELECT 'Print', {1}, DocumentTitle, '', '' FROM PrintLogs {0} " &
                                           " UNION ALL SELECT 'Violation', {1}, Reason, ScreenshotLocation, VideoLocation FROM ViolationLogs {0} " &
                                           " UNION ALL SELECT 'Website', {1}, URL, '', '' FROM WebsiteLogs {0}" &
                                           " UNION ALL SELECT 'Window', {1}, WindowCaption, '', '' FROM WindowLogs {0} " &
                                           " ) SELECT ld.Type as 'Type', ld.DateOfLog as 'DateOfLog', ld.TimeOfLog as 'TimeOfLog', ld.ComputerName as 'ComputerName', " &
                                           " ld.Username as 'Username', ld.Details as 'Details', ld.Screenshot as 'Screenshot', ld.Video as 'Video' FROM ld {2} WHERE DateOfRecord BETWEEN DATE( @dateOflog ) AND DATE( @dateOflog , '+1 day' ) AND {3}",
                                           whereClause,
                                           selectData,
                                           GetJoinWithGroupTableClause("ld"),
                                           GetWhereInListOfGroupsClause())
        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)

    End Sub

#Region " Group for All Computers Stored Procedures "
    Private Sub GetAllDataForGroupAndDate()
        Dim sp As New ComplexQuery(DSP_GetAllDataForGroupAndDate)
        Dim selectData As String = "strftime('%Y-%m-%d', DateOfRecord) as 'DateOfLog', strftime('%H:%M:%S', DateOfRecord) as 'TimeOfLog', Hostname, User as 'Username', CommonId "

        ' Only the day filter is applied inside ld; there is no user or computer test here.
        Dim whereClause As String = String.Format("WHERE DateOfRecord BETWEEN DATE( @dateOflog ) AND DATE( @dateOflog , '+1 day' )")

        ' The same nine-column ld as the per-user group query. With no ORDER BY, LIMIT @limit
        ' keeps whichever joined rows SQLite produces first, and a record in two listed groups can
        ' take up two of those rows.
        Dim query As String = String.Format("WITH ld (Type, DateOfLog, TimeOfLog, ComputerName, Username, CommonId, Details, Screenshot, Video) AS ( SELECT 'Application' AS Type, {1}, Path AS Details, '' as Screenshot, '' as Video FROM ApplicationLogs {0} " &
                                           " UNION ALL SELECT 'Delete', {1}, Path, '', '' FROM  DeleteLogs {0} " &
                                           " UNION ALL SELECT 'Print', {1}, DocumentTitle, '', '' FROM PrintLogs {0} " &
                                           " UNION ALL SELECT 'Violation', {1}, Reason, ScreenshotLocation, VideoLocation FROM ViolationLogs {0} " &
                                           " UNION ALL SELECT 'Website', {1}, URL, '', '' FROM WebsiteLogs {0}" &
                                           " UNION ALL SELECT 'Window', {1}, WindowCaption, '', '' FROM WindowLogs {0} " &
                                           " ) SELECT ld.Type as 'Type', ld.DateOfLog as 'DateOfLog', ld.TimeOfLog as 'TimeOfLog', ld.ComputerName as 'ComputerName', " &
                                           " ld.Username as 'Username', ld.Details as 'Details', ld.Screenshot as 'Screenshot', ld.Video as 'Video' FROM ld {2} where {3} LIMIT @limit",
                                           whereClause,
                                           selectData,
                                           GetJoinWithGroupTableClause("ld"),
                                           GetWhereInListOfGroupsClause())
        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)

    End Sub
#End Region

    Private Sub GetViolationSummaryForUser()
        Dim sp As New ComplexQuery(SP_GetViolationSessionHistoryForUser)
        ' User and Hostname use =, so @user and @computer are both required, and a null in either
        ' gives no rows. ID and ViolationStatus are returned along with the policy details for
        ' each violation.
        Dim query As String = "Select strftime('%H:%M:%S', DateOfRecord) as 'TimeOfLog', PolicyName, Trigger, ViolationType, Definition, ScreenshotLocation, VideoLocation, Severity, Notes, ID, ViolationStatus FROM ViolationLogs WHERE DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND User = @user AND Hostname = @computer ORDER BY DateOfRecord DESC LIMIT @limit"
        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)

    End Sub

    ''' <summary>
    ''' Group-restricted violation history, using the shared join and group-filter helpers on
    ''' ViolationLogs.
    ''' </summary>
    Private Sub GetViolationSummaryForUserForGroups()

        Dim sp As New ComplexQuery(SP_GetViolationSessionHistoryForUserForGroups)

        ' Columns are qualified with ViolationLogs where GroupToCommonId has a column of the same
        ' name (DateOfRecord, ID). "distinct" collapses the copies the join makes when one
        ' violation's CommonId is mapped to several listed groups, before LIMIT counts rows.
        Dim query As String = String.Format(
            "Select distinct strftime('%H:%M:%S', ViolationLogs.DateOfRecord) as 'TimeOfLog', PolicyName, Trigger, ViolationType, Definition, ScreenshotLocation, VideoLocation, Severity, Notes, ViolationLogs.ID, ViolationStatus FROM ViolationLogs {0}" &
            " WHERE ViolationLogs.DateOfRecord BETWEEN DATE( @dateOfLog ) AND DATE( @dateOfLog , '+1 day' ) AND User = @user AND Hostname = @computer AND {1}" &
            " ORDER BY ViolationLogs.DateOfRecord DESC LIMIT @limit",
            GetJoinWithGroupTableClause("ViolationLogs"),
            GetWhereInListOfGroupsClause())
        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)

    End Sub

    Public Sub GetAllDatesForGroups()
        Dim sp As New ComplexQuery(SP_GetAllDatesForGroups)

        ' Inside ld the column named DateOfRecord already holds the 'YYYY-MM-DD' day text, because
        ' the CTE column list overrides the 'DateOfLog' aliases. GROUP BY on group and day then
        ' removes the repeats left by UNION ALL; for example, two groups with records on three
        ' days each give six rows.
        Dim query As String = "with ld (DateOfRecord, CommonId) as" &
            " (select DISTINCT(strftime('%Y-%m-%d', DateOfRecord)) as 'DateOfLog', CommonId from ApplicationLogs" &
            " union all select DISTINCT(strftime('%Y-%m-%d', DateOfRecord)) as 'DateOfLog', CommonId from WindowLogs" &
            " union all select DISTINCT(strftime('%Y-%m-%d', DateOfRecord)) as 'DateOfLog', CommonId from PrintLogs" &
            " union all select DISTINCT(strftime('%Y-%m-%d', DateOfRecord)) as 'DateOfLog', CommonId from ViolationLogs" &
            " union all select DISTINCT(strftime('%Y-%m-%d', DateOfRecord)) as 'DateOfLog', CommonId from WebsiteLogs" &
            " union all select DISTINCT(strftime('%Y-%m-%d', DateOfRecord)) as 'DateOfLog', CommonId from DeleteLogs" &
            ") select GroupToCommonId.groupID, ld.DateOfRecord " &
            " from ld inner join GroupToCommonId " &
            " on GroupTocommonId.CommonId = ld.CommonId" &
            " where GroupTocommonId.GroupId in @groups " &
            " GROUP BY GroupToCommonId.groupID, strftime('%Y-%m-%d', ld.DateOfRecord)" &
            " ORDER BY GroupToCommonId.groupID, ld.DateOfRecord DESC"
        sp.AddGenericCommand(query)
        ComplexQueryStore.AddProcedure(sp)
    End Sub

    ''' <summary>
    ''' The fixed set of six log tables that the UNION builders loop over; their order sets the
    ''' order of the UNION parts. The hand-written group queries list the same tables themselves, so
    ''' a table added here does not reach those queries.
    ''' </summary>
    Private Function GetTableList() As IEnumerable(Of String)
        Return New List(Of String) From {"ApplicationLogs", "DeleteLogs", "PrintLogs", "ViolationLogs", "WebsiteLogs", "WindowLogs"}
    End Function
End Module
End Namespace
