' Reads and writes named values under one fixed machine-wide registry key, with a generic getter
' that converts a stored value to the type the caller asks for.
Namespace Helpers
    Module RegistryHelper
        Dim m_registryPath As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Taltetra Solutions Ltd\TaltetraV3"
        Public Sub SetValue(keyIdentifier As String, ByVal keyValue As Object)
            My.Computer.Registry.SetValue(
                   m_registryPath,
                   keyIdentifier,
                   keyValue)
        End Sub

        Public Function GetValue(Of TValue)(keyIdentifier As String) As TValue

            Dim val As Object = My.Computer.Registry.GetValue(m_registryPath, keyIdentifier, Nothing)

            If (val IsNot Nothing) Then
                Try
                    Return CType(val, TValue)
                Catch ex As InvalidCastException
                Catch ex As OverflowException

                End Try
            End If

            ' A missing value and a failed conversion both end here with the type's default
            ' (Nothing, 0 or False), so callers cannot tell a missing value from a stored default.
            Return Nothing
        End Function

    End Module
End Namespace
