Imports DorsaTra.DataAccess.DTO.QueryMapper
Namespace DataAccess.DTO.QueryResults
''' <summary>
''' Shared date, time, user and computer columns at positions 0-3; subclasses number their own
''' columns from there on.
''' </summary>
Public Class QueryBase
    ''' <summary>
    ''' Date of Log
    ''' </summary>
    <Order(0)>
    Public Property [Date]() As String
    ''' <summary>
    ''' Time of Log
    ''' </summary>
    <Order(1)>
    Public Property Time() As String
    ''' <summary>
    ''' Username
    ''' </summary>
    <Order(2)>
    Public Property User() As String
    ''' <summary>
    ''' Computer Name
    ''' </summary>
    <Order(3)>
    Public Property Computer() As String
End Class
End Namespace
