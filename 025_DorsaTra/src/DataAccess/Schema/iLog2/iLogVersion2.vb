' Describes the second iLog database layout as attributed classes and turns them into a schema
' object. GetSchema gives one instance of each of nine table classes to a new SchemaParser and
' returns the parsed result. Each of the seven log classes has the ID and DateOfRecord that its
' two interfaces require, Hostname and User columns marked Index(False), its own payload columns,
' and a CommonID that its ForeignKey attribute ties to CommonFieldsLogs.ID. The string constants
' repeat the table names written in the Name attributes, so renaming a table means changing both
' places.
Imports System.Reflection
Imports DataAccessLayer.Attributes
Imports DataAccessLayer.Models.SchemaParser
Imports DataAccessLayer.Warehousing

Namespace DataAccess.Schema.iLog2
    Public Module iLogVersion2
        ''' <summary>
        ''' Each value must equal the Name attribute text on the matching class, because the
        ''' attributes use literal strings rather than these constants.
        ''' </summary>
        Public Const ApplicationLogs_Table As String = "ApplicationLogs"
        Public Const DeleteLogs_Table As String = "DeleteLogs"
        Public Const PrintLogs_Table As String = "PrintLogs"
        Public Const SecurityLogs_Table As String = "SecurityLogs"
        Public Const ViolationLogs_Table As String = "ViolationLogs"
        Public Const WebsiteLogs_Table As String = "WebsiteLogs"
        Public Const WindowLogs_Table As String = "WindowLogs"
        Public Const CommonFieldsLogs_Table As String = "CommonFieldsLogs"
        Public Const GroupToCommonId_Table As String = "GroupToCommonId"
        ''' <summary>
        ''' Matches the CommonID property name declared on each of the seven log classes below.
        ''' </summary>
        Public Const CommonId_Field As String = "CommonID"

        Public Function GetSchema() As DataAccessLayer.Models.Schema.Schema
            Dim sp As New SchemaParser
            ' Only the instances in this list reach the parser: the seven log classes plus
            ' CommonFieldsLogs and GroupToCommonId, which are declared in their own files in this
            ' namespace.
            sp.ParseTables(New List(Of ITableObject) From {
                           New ApplicationLogs(),
                           New DeleteLogs(),
                           New PrintLogs(),
                           New SecurityLogs(),
                           New ViolationLogs(),
                           New WebsiteLogs(),
                           New WindowLogs(),
                           New CommonFieldsLogs(),
                           New GroupToCommonId()
                           })


            ' Schema is read after ParseTables has gone through the whole list.
            Return sp.Schema
        End Function

    End Module

    ''' <summary>
    ''' An application log row holds a Path and is linked to a CommonFieldsLogs row through
    ''' CommonID.
    ''' </summary>
    <Name("ApplicationLogs")>
    <Obfuscation([Exclude]:=True, ApplyToMembers:=True)>
    Class ApplicationLogs
        Implements ISchemaLogTable, IIDTable
        Public Property ID As Integer Implements IIDTable.ID
        Public Property DateOfRecord As Date Implements ISchemaLogTable.DateOfRecord
        ''' <summary>
        ''' In every log class here, Hostname and User carry Index(False), while the payload columns
        ''' carry no attribute.
        ''' </summary>
        <Index(False)>
        Public Property Hostname As String
        <Index(False)>
        Public Property User As String

        Public Property Path As String
        ''' <summary>
        ''' ForeignKey names its target through the CommonFieldsLogs_Table constant and the literal
        ''' column "ID", which must stay equal to the ID property on CommonFieldsLogs.
        ''' </summary>
        <ForeignKey(CommonFieldsLogs_Table, "ID")>
        Public Property CommonID As Integer

    End Class

    <Name("DeleteLogs")>
    <Obfuscation([Exclude]:=True, ApplyToMembers:=True)>
    Class DeleteLogs
        Implements ISchemaLogTable, IIDTable
        Public Property ID As Integer Implements IIDTable.ID
        Public Property DateOfRecord As Date Implements ISchemaLogTable.DateOfRecord
        <Index(False)>
        Public Property Hostname As String
        <Index(False)>
        Public Property User As String
        Public Property Path As String

        <ForeignKey(CommonFieldsLogs_Table, "ID")>
        Public Property CommonID As Integer
    End Class

    ''' <summary>
    ''' A print log row describes one print job; ColourMono is stored as text, while Copies, Pages
    ''' and PaperSize are integers with no range set here.
    ''' </summary>
    <Name("PrintLogs")>
    <Obfuscation([Exclude]:=True, ApplyToMembers:=True)>
    Class PrintLogs
        Implements ISchemaLogTable, IIDTable
        Public Property ID As Integer Implements IIDTable.ID
        Public Property DateOfRecord As Date Implements ISchemaLogTable.DateOfRecord
        <Index(False)>
        Public Property Hostname As String
        <Index(False)>
        Public Property User As String
        Public Property DocumentTitle As String
        Public Property Printer As String
        Public Property ColourMono As String
        Public Property Copies As Integer
        Public Property Pages As Integer
        Public Property PaperSize As Integer

        <ForeignKey(CommonFieldsLogs_Table, "ID")>
        Public Property CommonID As Integer
    End Class
    <Name("SecurityLogs")>
    <Obfuscation([Exclude]:=True, ApplyToMembers:=True)>
    Class SecurityLogs
        Implements ISchemaLogTable, IIDTable
        Public Property ID As Integer Implements IIDTable.ID
        Public Property DateOfRecord As Date Implements ISchemaLogTable.DateOfRecord
        <Index(False)>
        Public Property Hostname As String
        <Index(False)>
        Public Property User As String
        ''' <summary>
        ''' Action is stored as an integer code, and ExtraInfo holds any accompanying free text.
        ''' </summary>
        Public Property Action As Integer
        Public Property ExtraInfo As String
        <ForeignKey(CommonFieldsLogs_Table, "ID")>
        Public Property CommonID As Integer
    End Class

    <Name("ViolationLogs")>
    <Obfuscation([Exclude]:=True, ApplyToMembers:=True)>
    Class ViolationLogs
        Implements ISchemaLogTable, IIDTable
        Public Property ID As Integer Implements IIDTable.ID
        Public Property DateOfRecord As Date Implements ISchemaLogTable.DateOfRecord
        <Index(False)>
        Public Property Hostname As String
        <Index(False)>
        Public Property User As String
        ''' <summary>
        ''' ViolationType, Severity and ViolationStatus are integer codes, and the screenshot and
        ''' video are referenced by location strings rather than stored in the row.
        ''' </summary>
        Public Property ViolationType As Integer
        Public Property Reason As String
        Public Property ScreenshotLocation As String
        Public Property VideoLocation As String
        Public Property Severity As Integer
        Public Property Notes As String
        Public Property ViolationStatus As Integer
        Public Property Trigger As String
        Public Property PolicyName As String
        Public Property Definition As String

        ''' <summary>
        ''' ScreenshotHash is a separate text column beside ScreenshotLocation, and nothing here
        ''' ties the two together.
        ''' </summary>
        Public Property ScreenshotHash As String

        <ForeignKey(CommonFieldsLogs_Table, "ID")>
        Public Property CommonID As Integer

    End Class
    <Name("WebsiteLogs")>
    <Obfuscation([Exclude]:=True, ApplyToMembers:=True)>
    Class WebsiteLogs
        Implements ISchemaLogTable, IIDTable
        Public Property ID As Integer Implements IIDTable.ID
        Public Property DateOfRecord As Date Implements ISchemaLogTable.DateOfRecord
        <Index(False)>
        Public Property Hostname As String
        <Index(False)>
        Public Property User As String
        ''' <summary>
        ''' URL is plain text with no length or index attribute.
        ''' </summary>
        Public Property URL As String

        <ForeignKey(CommonFieldsLogs_Table, "ID")>
        Public Property CommonID As Integer
    End Class

    <Name("WindowLogs")>
    <Obfuscation([Exclude]:=True, ApplyToMembers:=True)>
    Class WindowLogs
        Implements ISchemaLogTable, IIDTable
        Public Property ID As Integer Implements IIDTable.ID
        Public Property DateOfRecord As Date Implements ISchemaLogTable.DateOfRecord
        <Index(False)>
        Public Property Hostname As String
        <Index(False)>
        Public Property User As String
        ''' <summary>
        ''' Status is text in this table, unlike the integer ViolationStatus in ViolationLogs.
        ''' </summary>
        Public Property WindowCaption As String
        Public Property Status As String

        <ForeignKey(CommonFieldsLogs_Table, "ID")>
        Public Property CommonID As Integer

    End Class


End Namespace
