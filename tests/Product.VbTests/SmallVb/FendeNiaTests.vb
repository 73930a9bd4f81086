Imports System.IO
Imports Xunit

Namespace SmallVb

    <Collection("SmallVbPipes")>
    Public Class FendeNiaTests

        <Fact>
        Public Sub RunConsoleAsksTheClientOfThisSessionToOpenTheConsole()
            Using client As New PipeServer("TaltetraNPC" & Process.GetCurrentProcess().SessionId, Function(r) "TRUE")
                ' With the answer TRUE no warning box opens and the program ends.
                Assert.Equal(0, RunProgram(Path.Combine(BinDir, "FendeNia.exe"), "", Nothing, 20000))
                Assert.Equal({"OPENCONSOLE" & Chr(2) & Chr(1)}, client.Requests)
            End Using
        End Sub

    End Class

End Namespace
