''' <summary>
''' Holds one log group's id, display name, type and a settable storage row id. Equality and hashing
''' look only at the group id, so two instances with the same id count as one in sets and dictionary
''' keys whatever their name, type or row id.
''' </summary>
Public Class ClientLogGroup

    Private m_RowId As Integer = -1
    Private m_GroupId As String = Nothing
    Private m_GroupName As String = Nothing
    Private m_logGroupType As ApplicationDataDLL.LogGroupType = Nothing

    ''' <summary>
    ''' rowId falls back to -1, the field's starting value, when the caller does not supply one.
    ''' </summary>
    Sub New(ByVal groupId As String, ByVal groupName As String, ByVal groupType As ApplicationDataDLL.LogGroupType, Optional rowId As Integer = -1)
        m_GroupId = groupId
        m_GroupName = groupName
        m_logGroupType = groupType
        m_RowId = rowId
    End Sub

    Public ReadOnly Property GroupId As String
        Get
            Return m_GroupId
        End Get
    End Property
    Public ReadOnly Property GroupName As String
        Get
            Return m_GroupName
        End Get
    End Property
    Public ReadOnly Property GroupType As ApplicationDataDLL.LogGroupType
        Get
            Return m_logGroupType
        End Get
    End Property

    Public Property RowId As Integer
        Get
            Return m_RowId
        End Get
        Set(ByVal value As Integer)
            m_RowId = value
        End Set
    End Property

    Public Overrides Function GetHashCode() As Integer
        ' Hashes only the id so it agrees with Equals; a Nothing id makes this throw.
        Return m_GroupId.GetHashCode()
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' The runtime types must match exactly, so a subclass instance never equals a base
        ' instance even when the ids match.
        If obj Is Nothing OrElse Not Me.GetType() Is obj.GetType() Then
            Return False
        End If
        Return CType(obj, ClientLogGroup).GroupId = m_GroupId
    End Function
End Class
