' Defines a log table that pairs a GroupId with a CommonId, and gives each row an ID and record
' date through its two interfaces.
Imports System.Reflection
Imports DataAccessLayer.Attributes
Imports DataAccessLayer.Models.SchemaParser

Namespace DataAccess.Schema.iLog2
    <Name("GroupToCommonId")>
    <Obfuscation([Exclude]:=True, ApplyToMembers:=True)>
    Class GroupToCommonId
        Implements ISchemaLogTable, IIDTable
        Public Property ID As Integer Implements IIDTable.ID
        Public Property DateOfRecord As Date Implements ISchemaLogTable.DateOfRecord
        Public Property GroupId As Integer
        ''' <summary>
        ''' CommonId has the same name as the log tables' CommonID column, but here it carries no
        ''' ForeignKey attribute, only Index(False).
        ''' </summary>
        <Index(False)>
        Public Property CommonId As Integer
    End Class


End Namespace
