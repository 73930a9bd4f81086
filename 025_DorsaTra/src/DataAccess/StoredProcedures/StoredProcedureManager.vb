' Exposes one entry point that registers the log viewer stored procedures.
Namespace DataAccess.StoredProcedures

    Module StoredProcedureManager
        Public Sub RegisterAllProcedures()
            LogViewerProcedures.RegisterProcedures()
        End Sub
    End Module

End Namespace
