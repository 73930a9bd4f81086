''' <summary>
''' Returns system uptime in seconds from GetTickCount64, rounded to the nearest second, or 0 if the
''' call throws.
''' </summary>
Module modMain
    Declare Function GetTickCount64 Lib "Kernel32" Alias _
        "GetTickCount64" () As ULong

    Public Function SystemUpTime() As ULong
        Try
            SystemUpTime = CULng(GetTickCount64() / 1000)

        Catch ex As Exception
            SystemUpTime = 0
        End Try

    End Function
End Module
