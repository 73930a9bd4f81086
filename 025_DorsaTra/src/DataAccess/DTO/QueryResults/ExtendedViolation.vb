' Holds one detailed violation row and supplies the data source through IQueryMapping. The
' numbered columns start with a composite record key built from the data source and row ID. These
' are followed by log date and time, machine, user, typed capture kind, severity and status, and
' several free-text and file-location fields.
Imports DorsaTra.DataAccess.DTO.QueryMapper
Imports DataAccessLayer.Models.QueueObjects.QueryOperations
Imports Definitions

Namespace DataAccess.DTO.QueryResults
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class ExtendedViolation
    Implements IQueryMapping

    ''' <summary>
    ''' ID carries no Order number, so it appears only as part of RecordID.
    ''' </summary>
    Public Property ID() As Integer
    Public Property DatasourceID() As Integer Implements IQueryMapping.DatasourceID

    <Order(0)>
    Public ReadOnly Property RecordID() As String
        Get
            ' Joins source and ID with a dot, e.g. DatasourceID 3 and ID 42 give "3.42". Rows with
            ' equal IDs from different sources therefore get different keys.
            Return String.Format("{0}.{1}", DatasourceID, ID)
        End Get
    End Property

    <Order(1)>
    Public Property DateOfLog() As String

    <Order(2)>
    Public Property TimeOfLog() As String

    <Order(3)>
    Public Property ComputerName() As String

    <Order(4)>
    Public Property UserName() As String

    <Order(5)>
    Public Property VioType() As Definitions.CaptureType

    <Order(6)>
    Public Property Reason() As String

    <Order(7)>
    Public Property ScreenshotLocation() As String

    <Order(8)>
    Public Property Severity() As Definitions.SeverityLevel

    <Order(9)>
    Public Property Notes() As String

    <Order(10)>
    Public Property VioStatus() As Definitions.LogViewerViolationStatus

    <Order(11)>
    Public Property VideoLocation() As String

    <Order(12)>
    Public Property Trigger() As String

    <Order(13)>
    Public Property PolicyName() As String

    <Order(14)>
    Public Property Definition() As String

    <Order(15)>
    Public Property ScreenshotMD5() As String
End Class
End Namespace
