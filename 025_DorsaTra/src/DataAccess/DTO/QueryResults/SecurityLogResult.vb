' Holds one security log row, numbered 0 to 5, without inheriting QueryBase.
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class SecurityLogResult
    <Order(0)>
    Public Property DateOfLog() As String

    <Order(1)>
    Public Property TimeOfLog() As String

    <Order(2)>
    Public Property Username() As String

    <Order(3)>
    Public Property ComputerName() As String

    ''' <summary>
    ''' Action is kept as a raw integer code, not as an enum.
    ''' </summary>
    <Order(4)>
    Public Property Action() As Integer

    <Order(5)>
    Public Property ExtraInfo() As String
End Class
End Namespace
