Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

Namespace DorbeRo

    ''' <summary>
    ''' A CUPS daemon of its own, on a socket in a temp folder, with one printer (the default) whose
    ''' backend writes each job into the folder Jobs. Only the utilities it starts print here.
    ''' </summary>
    Public NotInheritable Class DorbeRoCups
        Implements IDisposable

        Private ReadOnly m_Dir As String = NewTempDir()
        Private ReadOnly m_Cupsd As Process
        Public ReadOnly Jobs As String = NewTempDir()
        Private ReadOnly m_Socket As String = Path.Combine(m_Dir, "cups.sock")

        Public Sub New()
            For Each folder As String In {"bin/backend", "spool", "tmp", "cache", "state"}
                Directory.CreateDirectory(Path.Combine(m_Dir, folder))
            Next
            Dim backend As String = Path.Combine(m_Dir, "bin/backend/tofile")
            File.WriteAllText(backend, String.Join(vbLf, "#!/bin/sh", "[ $# -eq 0 ] && exit 0", "cat ""${6:-/dev/stdin}"" > ""${DEVICE_URI#tofile:}/job-$1.ps""", ""))
            File.WriteAllText(Path.Combine(m_Dir, "cupsd.conf"), String.Join(vbLf, "Listen " & m_Socket, "Browsing No", "<Location />", "Order allow,deny", "Allow all", "</Location>", ""))
            File.WriteAllText(Path.Combine(m_Dir, "cups-files.conf"), String.Join(vbLf, "ServerRoot " & m_Dir, "ServerBin " & m_Dir & "/bin", "RequestRoot " & m_Dir & "/spool",
                "TempDir " & m_Dir & "/tmp", "CacheDir " & m_Dir & "/cache", "StateDir " & m_Dir & "/state", "ErrorLog " & m_Dir & "/error_log", "AccessLog " & m_Dir & "/access_log", "PageLog " & m_Dir & "/page_log", ""))
            File.WriteAllText(Path.Combine(m_Dir, "printers.conf"), String.Join(vbLf, "<DefaultPrinter Office>", "State Idle", "Accepting Yes", "DeviceURI tofile:" & Jobs, "</DefaultPrinter>", ""))
            ' A backend no one else may read runs as the daemon's user (root too); cupsd starts it through its cups-exec.
            Process.Start("/bin/chmod", "700 " & backend).WaitForExit()
            Process.Start("/bin/ln", "-s /usr/lib/cups/daemon " & m_Dir & "/bin/daemon").WaitForExit()
            m_Cupsd = Process.Start(New ProcessStartInfo("/usr/sbin/cupsd", "-f -c " & m_Dir & "/cupsd.conf -s " & m_Dir & "/cups-files.conf") With {.UseShellExecute = False})
            WaitFor(Function() File.Exists(m_Socket), 10000)
        End Sub

        ''' <summary>Starts the utilities (StartDorbeRo) printing on this daemon's printer.</summary>
        Public Function Start(ParamArray fields As String()) As Process
            Environment.SetEnvironmentVariable("CUPS_SERVER", m_Socket)
            Try
                Return StartDorbeRo(fields)
            Finally
                Environment.SetEnvironmentVariable("CUPS_SERVER", Nothing)
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            StopDaemon(m_Cupsd, m_Dir)
        End Sub

    End Class

    ''' <summary>Printing in the user's session: the print dialog answered on the X display as a user would.</summary>
    <Collection("DorbeRoPipes")>
    Public Class DorbeRoPrintTests

        <Fact>
        Public Sub BrowseForPrinterRepliesWithThePrinterChosenOrCancelled()
            Using cups As New DorbeRoCups(), client As New PipeServer("IMPERONPC" & Session, Function(r) "True")
                Dim p As Process = cups.Start("BROWSEFORPRINTER", "english", "4")
                Assert.True(WaitFor(Function() X11.PressEnter("Print"), 20000))
                Assert.True(Ended(p, 20000))
                p = cups.Start("BROWSEFORPRINTER", "english", "5")
                Assert.True(WaitFor(Function() X11.CloseWindow("Print"), 20000))
                Assert.True(Ended(p, 20000))
                ' Mono's PrinterSettings.Duplex is 0, no Duplex value, which XmlSerializer refuses: the reply carries no settings.
                Assert.True(client.Has("BROWSEFORPRINTER" & Chr(1) & "4" & Chr(2)))
                Assert.True(client.Has("BROWSEFORPRINTER" & Chr(1) & "5" & Chr(2) & "CANCELLED"))
            End Using
        End Sub

        <Fact>
        Public Sub PrintViolationsAndPrintLogsPrintTheReportsOnThePrinterChosen()
            ' Sixty captures need a second page; the log (its date label between <b> and </b>) fits on one.
            Dim rows As String = String.Concat(Enumerable.Range(1, 60).Select(Function(i) "<Node><Cell>08:" & i.ToString("00") & "</Cell><Cell>Blocked site</Cell></Node>"))
            Dim violations As String = "<Log><Printouts><Tree /></Printouts><Violations><Tree>" & rows & "</Tree></Violations><Date>2026-12-14;09:00</Date></Log>"
            Dim logs As String = "<Log><URLs><Tree><Node><Cell>08:00</Cell><Cell>http://school.test/</Cell></Node></Tree></URLs><Date>&lt;b&gt;Date&lt;/b&gt;;2026-12-14</Date></Log>"
            Using cups As New DorbeRoCups(), client As New PipeServer("IMPERONPC" & Session, Function(r) "True")
                For Each command As String In {"PRINTVIOLATIONS" & Chr(1) & violations, "PRINTLOGS" & Chr(1) & logs}
                    Dim p As Process = cups.Start("AWAITNAMEDPIPECOMMAND", "1", "42")
                    Assert.True(WaitFor(Function() client.Has("NAMED_PIPE_READY" & Chr(1) & Chr(2) & "42"), 20000))
                    client.Requests.Clear()
                    ' Printed, the utilities close (before their reply, which the sender does not wait for).
                    Call New Global.DorbeRo.clsNamedPipes(Nothing, 1).SendMessageToPipeServer("TaltetraNPU" & Session, command, False)
                    Assert.True(WaitFor(Function() X11.PressEnter("Print"), 20000))
                    Assert.True(Ended(p, 20000))
                Next
                Dim jobs As String() = {Path.Combine(cups.Jobs, "job-1.ps"), Path.Combine(cups.Jobs, "job-2.ps")}
                Assert.True(WaitFor(Function() jobs.All(Function(j) File.Exists(j) AndAlso File.ReadAllText(j).TrimEnd().EndsWith("%%EOF")), 15000))
                Assert.Equal({"%%Pages: 2", "%%Pages: 1"}, jobs.Select(Function(j) File.ReadAllLines(j).First(Function(l) l.StartsWith("%%Pages:"))).ToArray())
            End Using
        End Sub

        <Fact>
        Public Sub PrintViolationsLeavesOutNoCaptureAtAPageBreak()
            ' A hundred captures run onto a third page.
            Dim rows As String = String.Concat(Enumerable.Range(1, 100).Select(Function(i) "<Node><Cell>Capture " & i & ".</Cell></Node>"))
            Using cups As New DorbeRoCups(), client As New PipeServer("IMPERONPC" & Session, Function(r) "True")
                Dim p As Process = cups.Start("AWAITNAMEDPIPECOMMAND", "1", "42")
                Assert.True(WaitFor(Function() client.Has("NAMED_PIPE_READY" & Chr(1) & Chr(2) & "42"), 20000))
                Call New Global.DorbeRo.clsNamedPipes(Nothing, 1).SendMessageToPipeServer("TaltetraNPU" & Session, "PRINTVIOLATIONS" & Chr(1) & "<Log><Printouts><Tree /></Printouts><Violations><Tree>" & rows & "</Tree></Violations><Date>2026-12-14</Date></Log>", False)
                Assert.True(WaitFor(Function() X11.PressEnter("Print"), 20000))
                Assert.True(Ended(p, 20000))
                Dim job As String = Path.Combine(cups.Jobs, "job-1.ps")
                Assert.True(WaitFor(Function() File.Exists(job) AndAlso File.ReadAllText(job).TrimEnd().EndsWith("%%EOF"), 15000))
                ' The printed text, what cairo shows between ( and ): the third page starts at capture 99.
                Dim text As String = String.Concat(Regex.Matches(File.ReadAllText(job), "\(([^)]*)\)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
                Assert.Contains("Capture 99.", text)
                Assert.Contains("Capture 100.", text)
            End Using
        End Sub

    End Class

End Namespace
