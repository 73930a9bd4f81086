' A data row for one log group with its repository ID; the Order attributes number GroupGuid,
' GroupName and GroupType one to three.
Imports System.Reflection
Imports ApplicationDataDLL
Imports DataAccessLayer.Repository

Namespace DataAccess.Models
    <Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class GroupItem
        Implements IRepositoryItem

        Public Property ID As Integer Implements IRepositoryItem.ID

        <Order(1)>
        Public Property GroupGuid As String
        <Order(2)>
        Public Property GroupName As String
        <Order(3)>
        Public Property GroupType As LogGroupType
    End Class
End Namespace
