Module modMain

    Public Function SystemUpTime() As ULong
        Dim lNow As ULong, lFreq As ULong

        'API Call to retrieve the number of counts from the high resolution performance counter (since startup)
        Dim lResult As Boolean = WindowsApi.Kernel32.QueryPerformanceCounter(lNow)

        'API Call to Retrieve the frequency of the high resolution performance counter, 
        'the number of counts that occur during 1 second
        lResult = WindowsApi.Kernel32.QueryPerformanceFrequency(lFreq)

        ' Counts divided by counts per second give whole seconds, so 36,000,000,000 counts at
        ' 10,000,000 per second return 3600.
        Return CULng(Math.Round(lNow / lFreq))
    End Function
End Module
