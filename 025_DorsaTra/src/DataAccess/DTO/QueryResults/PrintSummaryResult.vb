' Holds one print summary row with positions 0 to 7. It does not inherit QueryBase, so its ID,
' time, machine and user take its own numbering rather than QueryBase's 0 to 3.
Imports DorsaTra.DataAccess.DTO.QueryMapper

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class PrintSummaryResult
    <Order(0)>
    Public Property ID() As Integer

    <Order(1)>
    Public Property TimeOfLog() As String

    <Order(2)>
    Public Property ComputerName() As String

    <Order(3)>
    Public Property UserName() As String

    <Order(4)>
    Public Property Printer() As String

    <Order(5)>
    Public Property DocumentTitle() As String

    ''' <summary>
    ''' Pages and Copies are kept as separate integers; any total is left to the caller.
    ''' </summary>
    <Order(6)>
    Public Property Pages() As Integer

    <Order(7)>
    Public Property Copies() As Integer
End Class
End Namespace
