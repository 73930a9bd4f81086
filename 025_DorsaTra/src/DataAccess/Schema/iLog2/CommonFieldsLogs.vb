' Defines the CommonFieldsLogs table, which holds only an ID and a record date; each log table in
' iLogVersion2 points its CommonID foreign key at this ID.
Imports System.Reflection
Imports DataAccessLayer.Attributes
Imports DataAccessLayer.Models.SchemaParser

Namespace DataAccess.Schema.iLog2
    <Name("CommonFieldsLogs")>
    <Obfuscation([Exclude]:=True, ApplyToMembers:=True)>
    Class CommonFieldsLogs
        Implements ISchemaLogTable, IIDTable
        Public Property ID As Integer Implements IIDTable.ID
        Public Property DateOfRecord As Date Implements ISchemaLogTable.DateOfRecord
    End Class
End Namespace
