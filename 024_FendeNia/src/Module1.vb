Imports System.Globalization
Imports System.Threading

Module Module1

    Dim myNamedPipe As clsNamedPipes

    Sub New()

        myNamedPipe = New clsNamedPipes(Nothing, 2)

    End Sub

    Declare Function QueryPerformanceCounter Lib "Kernel32" (ByRef X As ULong) As Integer
    Declare Function QueryPerformanceFrequency Lib "Kernel32" (ByRef X As ULong) As Integer


    Public Function SystemUpTime() As UInt64

        Dim StartTime, Frequency As UInt64

        Try

            'uses the high-resolution performance counter to get the time server has been running
            QueryPerformanceCounter(StartTime)
            QueryPerformanceFrequency(Frequency)

            ' "/" divides as Double and the quotient is rounded to whole seconds, e.g. 30,000,000
            ' counts at 10,000,000 per second gives 3. A zero frequency gives a non-finite
            ' quotient whose conversion throws, so 0 is returned.
            Return StartTime / Frequency

        Catch
            Return 0
        End Try

    End Function


    Sub Main()

        Dim taltetraServerMessage As String

        ' The session id in the pipe name targets this session's pipe; True waits up to 15 seconds
        ' for the reply.
        taltetraServerMessage = myNamedPipe.SendMessageToPipeServer("TaltetraNPC" & TaltetraCommon.clsCreateProcess.GetSessionIdOfApplication, "OPENCONSOLE" & Chr(0002) & Chr(0001), True)

        'above line returns "TRUE" for success (meaning they are running in Console Mode), anything else if unable to communicate with TaltetraClientSVC

        Dim clsResource As New LanguageResources.clsLanguageResources("en")

        Dim language As String = ""

        language = CultureInfo.CurrentUICulture.Name

        If language = "" Then language = Thread.CurrentThread.CurrentCulture.Name
        clsResource.Language = language

        ' Timeouts and failed connections come back as an empty string, so they also show the
        ' warning.
        If taltetraServerMessage <> "TRUE" Then
            MsgBox(clsResource.GetPhrase("Unable to communicate with the Taltetra Services, please ensure the TaltetraClientSVC is started under the Services Control Panel or see your Administrator"), MsgBoxStyle.Exclamation, "Taltetra - " & clsResource.GetPhrase("Run Console"))
        End If

    End Sub

End Module
