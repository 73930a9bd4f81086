Namespace DataAccess.DTO.QueryMapper
    ''' <summary>
    ''' Marks a result property as a serialised column and gives its position (QueryHighLevelAPIBase.ToSerialisedString).
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class OrderAttribute
        Inherits Attribute

        Public ReadOnly Property Order As Integer

        Public Sub New(order As Integer)
            Me.Order = order
        End Sub
    End Class
End Namespace
