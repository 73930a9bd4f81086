Imports System.Reflection

Namespace DataAccess.DTO.QueryResults
''' <summary>
''' One result row holding a single printer name.
''' </summary>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class DistinctPrinter

    ''' <summary>
    ''' Name of a printer
    ''' </summary>
    <Order(0)>
    Public Property Printer As String

End Class
End Namespace
