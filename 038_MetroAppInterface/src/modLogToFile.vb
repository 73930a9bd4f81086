Imports System.IO

''' <summary>
''' The debug log the program writes to (named by the callers, e.g. "C:\MetroAppDebugOut.txt").
''' </summary>
Public Module modLogToFile

    ''' <summary>
    ''' Appends one tab-separated, timestamped line; write errors are swallowed so logging never breaks a caller.
    ''' </summary>
    Public Sub LogToFile(ByVal pText As String, Optional ByVal pFileName As String = "C:\DebugLog.txt")
        Dim w As StreamWriter = Nothing
        Try
            w = File.AppendText(pFileName)
            w.AutoFlush = True
            w.WriteLine(Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & pText)
        Catch ex As Exception
        Finally
            If w IsNot Nothing Then w.Dispose()
        End Try
    End Sub

End Module
