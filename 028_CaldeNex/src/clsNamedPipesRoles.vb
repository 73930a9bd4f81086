Partial Public Class clsNamedPipes

    ''' <summary>
    ''' Roles a pipe end point plays; the value is handed to the constructor as the number of listening
    ''' instances. PERVASIVE: two instances, as the other callers of this class create.
    ''' </summary>
    Public Enum PipesEndPointConnectionRoles
        PERVASIVE = 2
    End Enum

End Class
