''' <summary>
''' The kind of node in the log viewer's tree that a date lookup is made for.
''' </summary>
Public Class LogTree
    Public Enum ItemType
        Group
        Computer
        User
    End Enum
End Class
