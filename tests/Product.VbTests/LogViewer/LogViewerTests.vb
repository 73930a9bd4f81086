Imports System.Drawing.Printing
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports LogViewer_Standalone
Imports LogViewerDll
Imports Xunit

Namespace LogViewer

    ''' <summary>
    ''' Drives the log viewer as the program runs it: FrmLogViewerMain is My.Forms' default instance, started
    ''' with the command line "english|logFolder", answering from LogManager_Server in process.
    ''' </summary>
    Public Class LogViewerTests
        Implements IDisposable

        Private Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static

        Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "lv" & Guid.NewGuid().ToString("N"))
        Private ReadOnly m_Today As String = Date.Today.ToString("yyyy-MM-dd")
        Private ReadOnly m_Yesterday As String = Date.Today.AddDays(-1).ToString("yyyy-MM-dd")
        Private ReadOnly m_OldArgs As String() = Environment.GetCommandLineArgs()
        Private m_Main As FrmLogViewerMain
        Private m_Answerer As System.Windows.Forms.Timer
        Private ReadOnly m_Answers As New Queue(Of Action(Of Form))
        Private ReadOnly m_Unexpected As New List(Of String)

        <DllImport("__Internal")>
        Private Shared Function mono_runtime_set_main_args(argc As Integer, argv As String()) As Integer
        End Function

        Public Sub New()
            Dim t As String = m_Today & " "
            WriteLog(m_Today, "alice",
                     {"08:00:05", "0", "PC01", t & "08:00:00", "Notepad - notes.txt", "0x1A", "OPEN"},
                     {"08:10:05", "0", "PC01", t & "08:00:00", "Notepad - notes.txt", "0x1A", "CLOSED"},
                     {"08:01:00", "1", "PC01", t & "08:00:00", "C:/Windows/notepad.exe", "4242", "OPEN"},
                     {"08:02:00", "2", "PC01", t & "08:00:00", "www.example.com", "93.184.216.34"},
                     {"08:02:30", "2", "PC01", t & "08:00:00", "www.example.org", "93.184.216.35"},
                     {"08:03:00", "3", "PC01", t & "08:00:00", "report.docx", "Office Printer", "Mono", "1", "3"},
                     {"08:04:00", "4", "PC01", t & "08:00:00", "C:/Users/alice/old.txt"},
                     {"08:05:00", "5", "PC01", t & "08:00:00", "0", "games website", "shot1.png", "", "", "", "0", "first", "High"})
            WriteLog(m_Today, "bob",
                     {"09:15:00", "2", "PC02", t & "09:00:00", "www.example.com", "93.184.216.34"},
                     {"09:20:00", "5", "PC02", t & "09:00:00", "3", "chat window", "shot1.png", "", "", "", "1", "checked", "Low"})
            WriteLog(m_Yesterday, "alice", {"10:00:00", "2", "PC01", m_Yesterday & " 10:00:00", "www.example.com", "93.184.216.34"})
            Directory.CreateDirectory(Path.Combine(m_Dir, "Images"))
            Using shot As New Bitmap(64, 40)
                Graphics.FromImage(shot).Clear(Color.Red)
                shot.Save(Path.Combine(m_Dir, "Images", "shot1.png"), Imaging.ImageFormat.Png)
            End Using
            mono_runtime_set_main_args(2, {"LogViewerStandalone.exe", "english|" & m_Dir})
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Main IsNot Nothing AndAlso Not m_Main.IsDisposed Then m_Main.Close()
            Pump(20)
            m_Answerer?.Dispose()
            mono_runtime_set_main_args(m_OldArgs.Length, m_OldArgs)
            Directory.Delete(m_Dir, True)
            Assert.Empty(m_Unexpected)
        End Sub

        Private Sub WriteLog(logDate As String, user As String, ParamArray lines()() As String)
            Directory.CreateDirectory(Path.Combine(m_Dir, "TEXT", logDate))
            File.WriteAllLines(Path.Combine(m_Dir, "TEXT", logDate, user & ".txt"), lines.Select(Function(l) String.Join(Chr(1), l)))
        End Sub

#Region "Helpers"

        ''' <summary>My.Forms' default instance of a form of the program (the one its code calls).</summary>
        Private Shared Function DefaultForm(name As String) As Form
            Dim forms As Object = GetType(FrmLogViewerMain).Assembly.GetType("LogViewer_Standalone.My.MyProject").GetProperty("Forms", Flags).GetValue(Nothing)
            Return CType(forms.GetType().GetProperty(name).GetValue(forms), Form)
        End Function

        Private Shared Function Member(Of T)(o As Object, name As String) As T
            Dim p As PropertyInfo = o.GetType().GetProperty(name, Flags)
            Return CType(If(p IsNot Nothing, p.GetValue(o), o.GetType().GetField(name, Flags).GetValue(o)), T)
        End Function

        Private Shared Function CallPrivate(o As Object, name As String, ParamArray args() As Object) As Object
            Return o.GetType().GetMethod(name, Flags).Invoke(o, args)
        End Function

        Private Shared Sub Pump(times As Integer)
            For i As Integer = 1 To times
                Application.DoEvents()
                Thread.Sleep(10)
            Next
        End Sub

        Private Shared Sub WaitFor(condition As Func(Of Boolean))
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Do Until condition()
                Application.DoEvents()
                Thread.Sleep(10)
                If sw.ElapsedMilliseconds > 20000 Then Throw New TimeoutException()
            Loop
        End Sub

        ''' <summary>Waits until the operation in hand is over (the program's own test of being busy).</summary>
        Private Sub WaitIdle()
            Pump(5)
            WaitFor(Function() m_Main.WorkerThread Is Nothing)
            Pump(5)
        End Sub

        ''' <summary>
        ''' Answers the modal dialogs that open next on this thread, one action each, in order. A dialog nothing was
        ''' queued for is noted and every open dialog closed, so the test fails instead of hanging.
        ''' </summary>
        Private Sub AnswerDialogs(ParamArray actions() As Action(Of Form))
            For Each a As Action(Of Form) In actions
                m_Answers.Enqueue(a)
            Next
            If m_Answerer IsNot Nothing Then Return
            Dim answered As New List(Of Form)
            m_Answerer = New System.Windows.Forms.Timer With {.Interval = 30}
            AddHandler m_Answerer.Tick,
                Sub()
                    answered.RemoveAll(Function(d) d.IsDisposed OrElse Not d.Visible)
                    Dim dialogs As Form() = Application.OpenForms.Cast(Of Form)().Where(Function(d) d.Modal AndAlso d.Visible AndAlso Not d.InvokeRequired).ToArray()
                    Dim f As Form = dialogs.FirstOrDefault(Function(d) Not answered.Contains(d))
                    If f Is Nothing Then Return
                    answered.Add(f)
                    If m_Answers.Count > 0 Then
                        ' Run after this tick returns: Mono fires no tick while its timer's last one is running.
                        Dim answer As Action(Of Form) = m_Answers.Dequeue()
                        f.BeginInvoke(Sub() answer(f))
                    Else
                        m_Unexpected.Add(f.Text & ": " & CStr(f.GetType().GetField("msgbox_text", Flags)?.GetValue(f)))
                        For Each d As Form In dialogs.Reverse()
                            d.Close()
                        Next
                    End If
                End Sub
            m_Answerer.Start()
        End Sub

        Private Shared Function Find(Of T As Control)(parent As Control) As IEnumerable(Of T)
            Dim all As New List(Of T)
            For Each c As Control In parent.Controls
                If TypeOf c Is T Then all.Add(CType(c, T))
                all.AddRange(Find(Of T)(c))
            Next
            Return all
        End Function

        ''' <summary>Presses a dialog's button by its text (MessageBoxEx, print dialog, file dialog).</summary>
        Private Shared Sub Press(dialog As Form, text As String)
            Find(Of Button)(dialog).First(Function(b) b.Text.Replace("&", "") = text).PerformClick()
        End Sub

        ''' <summary>Answers a file dialog with a file name.</summary>
        Private Shared Function SaveAs(fileName As String) As Action(Of Form)
            Return Sub(d)
                       Find(Of ComboBox)(d).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso Not c.Text.Contains("(*.")).Text = fileName
                       Press(d, "Save")
                   End Sub
        End Function

        ''' <summary>
        ''' Answers the owner's save dialog with a file name. The dialog starts in the test folder: Mono's otherwise
        ''' opens in the folder last used by any program (~/.mono/mwf_config), perhaps one since deleted, and refuses.
        ''' </summary>
        Private Sub AnswerSaveAs(owner As Form, fileName As String, ParamArray more() As Action(Of Form))
            Member(Of SaveFileDialog)(owner, "SaveFileDialog1").InitialDirectory = m_Dir
            AnswerDialogs({SaveAs(fileName)}.Concat(more).ToArray())
        End Sub

        Private Function OpenMain() As FrmLogViewerMain
            m_Main = CType(DefaultForm("FrmLogViewerMain"), FrmLogViewerMain)
            m_Main.Show()
            WaitFor(Function() Tree("tvDates").Nodes.Count > 0)
            WaitIdle()
            Return m_Main
        End Function

        Private Function Tree(name As String, Optional form As Form = Nothing) As AdvTree
            Return Member(Of AdvTree)(If(form, m_Main), name)
        End Function

        Private Shared Function Texts(tv As AdvTree, cell As Integer) As String()
            Return tv.Nodes.Cast(Of Node)().Select(Function(n) n.Cells(cell).Text).ToArray()
        End Function

        ''' <summary>Expands date → user → computer as the tree does and clicks the logon.</summary>
        Private Function OpenSession(user As String, pc As String) As Node
            Dim dates As AdvTree = Tree("tvDates")
            Dim node As Node = dates.Nodes(0)
            For Each child As String In {user, pc}
                CallPrivate(m_Main, "ExpandNode", node, True)
                node = node.Nodes.Cast(Of Node)().First(Function(n) n.Text = child)
            Next
            CallPrivate(m_Main, "ExpandNode", node, True)
            Dim logon As Node = node.Nodes(0)
            CallPrivate(m_Main, "DatesNodeClick", logon)
            WaitIdle()
            Return logon
        End Function

        Private Shared Function RenderPages(doc As PrintDocument) As Integer
            Dim pages As Integer = 0
            Using page As New Bitmap(850, 1100), g As Graphics = Graphics.FromImage(page)
                Dim more As Boolean = True
                Do While more AndAlso pages < 20
                    Dim e As New PrintPageEventArgs(g, New Rectangle(40, 40, 770, 1020), New Rectangle(0, 0, 850, 1100), Nothing)
                    GetType(PrintDocument).GetMethod("OnPrintPage", Flags).Invoke(doc, {e})
                    pages += 1
                    more = e.HasMorePages
                Loop
            End Using
            Return pages
        End Function

#End Region

        <Fact>
        Public Sub LogTree_DateUserComputerLogon_FillsTheTabsSortsAndOpensWebsites()
            OpenMain()
            ' Newest date first; the first date is clicked and its day summary shown.
            Assert.Equal({m_Today, m_Yesterday}, Texts(Tree("tvDates"), 0))
            Assert.Equal({"alice", "bob"}, Texts(Tree("tvViolations"), 1).OrderBy(Function(s) s).ToArray())
            Assert.Equal("Todays Captures (2)", Member(Of TabItem)(m_Main, "tabViolations").Text)
            Assert.Equal({"alice"}, Texts(Tree("tvPrintouts"), 1))

            Dim logon As Node = OpenSession("alice", "PC01")
            Assert.Equal("08:00:00", logon.Text)
            Assert.Equal(m_Today & " 08:00:00", logon.Name)
            Assert.Equal(m_Today & ";alice;PC01;08:00:00", logon.FullPath)
            ' Only OPEN windows are listed, with the time until their CLOSED entry.
            Assert.Equal({"Notepad - notes.txt"}, Texts(Tree("tvWindows"), 1))
            Assert.Equal({"00:10:00"}, Texts(Tree("tvWindows"), 2))
            Assert.Equal({"C:/Windows/notepad.exe"}, Texts(Tree("tvApplications"), 1))
            Assert.Equal({"report.docx"}, Texts(Tree("tvPrintouts"), 3))
            Assert.Equal({"C:/Users/alice/old.txt"}, Texts(Tree("tvDeletedFiles"), 1))
            Assert.Equal({"games website"}, Texts(Tree("tvViolations"), 5))
            Assert.Equal("Websites Visited (2)", Member(Of TabItem)(m_Main, "tabWebsites").Text)

            ' Newest first after loading; a click on the time header sorts the other way.
            Dim websites As AdvTree = Tree("tvWebsites")
            Assert.Equal({"www.example.org", "www.example.com"}, Texts(websites, 1))
            GetType(Control).GetMethod("OnMouseDown", Flags).Invoke(websites, {New MouseEventArgs(MouseButtons.Left, 1, 3, 3, 0)})
            Assert.Equal({"www.example.com", "www.example.org"}, Texts(websites, 1))

            ' A double-click hands the address to the desktop's browser opener.
            Dim bin As String = Path.Combine(m_Dir, "bin"), opened As String = Path.Combine(m_Dir, "opened.txt")
            Directory.CreateDirectory(bin)
            File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > '" & opened & "'" & vbLf)
            Process.Start("chmod", "+x " & Path.Combine(bin, "xdg-open")).WaitForExit()
            Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
            Environment.SetEnvironmentVariable("PATH", bin & ":" & oldPath)
            ' A message box here would mean the browser could not be started.
            AnswerDialogs()
            Try
                CallPrivate(m_Main, "tvWebsites_NodeDoubleClick", websites, New TreeNodeMouseEventArgs(websites.Nodes(1), MouseButtons.Left, 2, 0, 0, 0))
                WaitFor(Function() File.Exists(opened) AndAlso File.ReadAllText(opened).Length > 0)
                Assert.Equal("http://www.example.org/", File.ReadAllText(opened).Trim())
            Finally
                Environment.SetEnvironmentVariable("PATH", oldPath)
            End Try
        End Sub

        <Fact>
        Public Sub Search_FromButtonOrMenu_FindsExportsAndJumpsToTheItem()
            OpenMain()
            Member(Of ButtonX)(m_Main, "btnSearch").PerformClick()
            Dim search As Form = DefaultForm("frmLogViewerSearchForm")
            WaitFor(Function() search.Visible)
            search.Close()
            Pump(5)
            ' The menu item opens the same search window as the button.
            Member(Of ButtonItem)(m_Main, "ButtonItem2").RaiseClick()
            search = DefaultForm("frmLogViewerSearchForm")
            WaitFor(Function() search.Visible)

            search.Controls.Find("txtSearchFor", True)(0).Text = "example"
            CType(search.Controls.Find("ComboBox_searchIn", True)(0), ComboBox).SelectedIndex = 2  ' websites
            CType(search.Controls.Find("ComboBox_dates", True)(0), ComboBox).SelectedIndex = 0  ' all dates
            CType(search.Controls.Find("Button_search", True)(0), Button).PerformClick()
            Dim results As AdvTree = Tree("tvResults", search)
            WaitFor(Function() results.Nodes.Count > 0)
            WaitIdle()
            Assert.Equal({m_Yesterday & " alice 10:00:00 www.example.com", m_Today & " alice 08:02:00 www.example.com", m_Today & " alice 08:02:30 www.example.org", m_Today & " bob 09:15:00 www.example.com"},
                         results.Nodes.Cast(Of Node)().Select(Function(n) n.Text & " " & n.Cells(1).Text & " " & n.Cells(4).Text & " " & n.Cells(5).Text).OrderBy(Function(s) s).ToArray())

            Dim csv As String = Path.Combine(m_Dir, "search.csv")
            AnswerSaveAs(search, csv, Sub(d) Press(d, "OK"))
            CType(search.Controls.Find("btnExport", True)(0), Button).PerformClick()
            Assert.Equal(5, File.ReadAllLines(csv).Length)
            Assert.Contains(m_Today & ",bob,PC02,09:00:00,09:15:00,www.example.com", File.ReadAllLines(csv))

            ' A double-click opens that session in the main window with the found website selected.
            Dim found As Node = results.Nodes.Cast(Of Node)().First(Function(n) n.Cells(5).Text = "www.example.org")
            CallPrivate(search, "tvResults_NodeDoubleClick", results, New TreeNodeMouseEventArgs(found, MouseButtons.Left, 2, 0, 0, 0))
            WaitIdle()
            Assert.Equal(m_Today & ";alice;PC01;08:00:00", Tree("tvDates").SelectedNode.FullPath)
            Assert.Same(Member(Of TabItem)(m_Main, "tabWebsites"), Member(Of DevComponents.DotNetBar.TabControl)(m_Main, "tabs").SelectedTab)
            Assert.Equal("www.example.org", Tree("tvWebsites").SelectedNode.Cells(1).Text)
        End Sub

        <Fact>
        Public Sub Report_MostVisitedWebsites_ListsDrawsThePieAndExports()
            OpenMain()
            Member(Of ButtonX)(m_Main, "btnReport").PerformClick()
            Dim report As Form = DefaultForm("FrmLogViewerReportForm")
            WaitFor(Function() report.Visible)
            CType(report.Controls.Find("RadioButton_allDates", True)(0), CheckBox).Checked = True
            CType(report.Controls.Find("Button_report", True)(0), Button).PerformClick()
            Dim results As AdvTree = Tree("tvResults", report)
            WaitFor(Function() results.Nodes.Count > 0)
            WaitIdle()

            Assert.Equal({"3 www.example.com", "1 www.example.org"}, results.Nodes.Cast(Of Node)().Select(Function(n) n.Text & " " & n.Cells(1).Text).ToArray())
            Assert.Equal(Color.Red, results.Nodes(0).Style.TextColor)
            Dim chart As Panel = CType(report.Controls.Find("panelChart", True)(0), Panel)
            Assert.True(chart.Visible)
            ' Three quarters red from twelve o'clock clockwise, the last quarter green.
            Dim pie As Bitmap = CType(chart.BackgroundImage, Bitmap)
            Assert.Equal(Color.Red.ToArgb(), pie.GetPixel(67, 100).ToArgb())
            Assert.Equal(Color.Green.ToArgb(), pie.GetPixel(40, 40).ToArgb())

            Dim csv As String = Path.Combine(m_Dir, "report.csv")
            AnswerSaveAs(report, csv, Sub(d) Press(d, "OK"))
            CType(report.Controls.Find("btnExport", True)(0), Button).PerformClick()
            Assert.Equal({"Count,Resource", "3,www.example.com", "1,www.example.org"}, File.ReadAllLines(csv))
        End Sub

        <Fact>
        Public Sub Report_WaitFormCancel_StopsTheRunningReport()
            OpenMain()
            ' The report request is held until cancelled, so it is still running when Cancel is pressed.
            Dim client As LogManager_Client = CType(GetType(FrmLogViewerMain).Assembly.GetType("LogViewer_Standalone.modMain").GetProperty("LogViewerClient", Flags).GetValue(Nothing), LogManager_Client)
            Dim field As FieldInfo = GetType(LogManager_Client).GetField("EventDoReport", Flags)
            Dim original As [Delegate] = CType(field.GetValue(client), [Delegate])
            Dim gate As New ManualResetEvent(False)
            Dim cancelled As New List(Of Integer)
            Dim onCancel As New LogManager_Client.CancelReportDelegate(Sub(id) cancelled.Add(id))
            field.SetValue(client, [Delegate].Combine(New LogManager_Client.DoReportDelegate(Sub(ByRef r As String, id As Integer, w As Integer, a As String, b As String, c As String, d As String, t1 As String, t2 As String, x1 As Boolean, x2 As Boolean) gate.WaitOne()), original))
            AddHandler client.EventCancelReport, onCancel
            Try
                Member(Of ButtonX)(m_Main, "btnReport").PerformClick()
                Dim report As Form = DefaultForm("FrmLogViewerReportForm")
                WaitFor(Function() report.Visible)
                CType(report.Controls.Find("Button_report", True)(0), Button).PerformClick()
                Dim worker As Thread = m_Main.WorkerThread
                Assert.True(m_Main.WaitingForReport)
                Dim wait As Form = DefaultForm("frmLogViewerPleasewait")
                Assert.True(wait.Visible)

                CType(wait.Controls.Find("btnCancel", True)(0), Button).PerformClick()
                Assert.Equal({0}, cancelled)
                Assert.True(worker.Join(5000))
                Assert.Null(m_Main.WorkerThread)
                Assert.False(m_Main.WaitingForReport)
                Pump(20)
                Assert.Equal(0, Tree("tvResults", report).Nodes.Count)
                Assert.False(report.Controls.Find("panelChart", True)(0).Visible)
            Finally
                gate.Set()
                field.SetValue(client, original)
                RemoveHandler client.EventCancelReport, onCancel
            End Try
        End Sub

        <Fact>
        Public Sub PrintAndExport_DaySummaryAndUserSession()
            OpenMain()
            AnswerDialogs(Sub(d) Press(d, "Cancel"))
            Member(Of ButtonX)(m_Main, "btnPrint").PerformClick()
            Dim csv As String = Path.Combine(m_Dir, "day.csv")
            AnswerSaveAs(m_Main, csv, Sub(d) Press(d, "OK"))
            Member(Of ButtonX)(m_Main, "btnExport").PerformClick()
            Dim day As String() = File.ReadAllLines(csv)
            Assert.Contains("Date of log :    " & m_Today, day)
            Assert.Contains("2 captures logged", day)
            Assert.Contains("09:20:00,bob,PC02,09:00:00,WindowCaption,chat window,Yes,checked,shot1.png,", day)
            ' The day summary prints on one page.
            Assert.Equal(1, RenderPages(Member(Of PrintDocument)(m_Main, "PrintDocument_violations")))

            OpenSession("alice", "PC01")
            ' The print options chosen (no applications) hold for the print and the export.
            AnswerDialogs(Sub(d)
                              CType(d.Controls.Find("CheckBox_Applications", True)(0), CheckBox).Checked = False
                              CType(d.Controls.Find("Button_ok", True)(0), Button).PerformClick()
                          End Sub,
                          Sub(d) Press(d, "Cancel"))
            Member(Of ButtonX)(m_Main, "btnPrint").PerformClick()
            Assert.False(Member(Of Boolean)(m_Main, "_bPrintApps"))
            Assert.True(Member(Of Boolean)(m_Main, "_bPrintURLs"))
            Assert.Equal(1, RenderPages(Member(Of PrintDocument)(m_Main, "PrintDocument_entries")))

            csv = Path.Combine(m_Dir, "session.csv")
            AnswerSaveAs(m_Main, csv, Sub(d) Press(d, "OK"))
            Member(Of ButtonX)(m_Main, "btnExport").PerformClick()
            Dim session As String() = File.ReadAllLines(csv)
            Assert.Contains("Username :       alice", session)
            Assert.Contains("Computer :       PC01", session)
            Assert.Contains("08:02:30,www.example.org,", session)
            Assert.DoesNotContain("---Applications---", session)
        End Sub

        <Fact>
        Public Sub ViolationImage_ViewSaveAsAndPrint()
            OpenMain()
            Dim violations As AdvTree = Tree("tvViolations")
            violations.SelectedNode = violations.Nodes.Cast(Of Node)().First(Function(n) n.Cells(1).Text = "alice")
            Member(Of ToolStripMenuItem)(m_Main, "btnViewImage").PerformClick()
            Dim viewer As FrmLogViewerViolationImageForm = CType(DefaultForm("FrmLogViewerViolationImageForm"), FrmLogViewerViolationImageForm)
            WaitFor(Function() viewer.Visible)
            Assert.Equal(New Size(64, 40), viewer.TheImage.Size)

            Dim bmp As String = Path.Combine(m_Dir, "saved.bmp")
            AnswerSaveAs(viewer, bmp)
            Member(Of ButtonItem)(viewer, "ButtonItem2").RaiseClick()
            Using saved As New Bitmap(bmp)
                Assert.Equal(Color.Red.ToArgb(), saved.GetPixel(10, 10).ToArgb())
            End Using

            ' The page shows the image 40 in from the corner.
            Using page As New Bitmap(850, 1100), g As Graphics = Graphics.FromImage(page)
                g.Clear(Color.White)
                CallPrivate(viewer, "printDoc_PrintPage", Nothing, New PrintPageEventArgs(g, New Rectangle(40, 40, 770, 1020), New Rectangle(0, 0, 850, 1100), Nothing))
                Assert.Equal(Color.Red.ToArgb(), page.GetPixel(60, 60).ToArgb())
                Assert.Equal(Color.White.ToArgb(), page.GetPixel(20, 20).ToArgb())
            End Using
        End Sub

        <Fact>
        Public Sub ClosingTheMainWindow_StopsTheWorkerAndClosesTheOtherWindows()
            OpenMain()
            Member(Of ButtonX)(m_Main, "btnSearch").PerformClick()
            Member(Of ButtonX)(m_Main, "btnReport").PerformClick()
            Dim search As Form = DefaultForm("frmLogViewerSearchForm"), report As Form = DefaultForm("FrmLogViewerReportForm")
            WaitFor(Function() search.Visible AndAlso report.Visible)
            Dim worker As New Thread(Sub() Thread.Sleep(Timeout.Infinite)) With {.IsBackground = True}
            worker.Start()
            m_Main.WorkerThread = worker
            m_Main.WaitingForReport = True

            m_Main.Close()
            Pump(5)
            Assert.True(worker.Join(5000))
            Assert.True(search.IsDisposed)
            Assert.True(report.IsDisposed)
            Assert.DoesNotContain(Application.OpenForms.Cast(Of Form)(), Function(f) TypeOf f Is frmLogViewerPleasewait AndAlso f.Visible)
        End Sub


        Private Function Rows(Of T)(xml As String) As List(Of T)
            Return TaltetraCommon.clsXMLSerialise.DeSerialise(Of List(Of T))(xml)
        End Function

        <Fact>
        Public Sub Server_ReportFiltersUserExactlyComputerByItsStartAndTimesWindowsUntilClosed()
            Dim server As New LogManager_Server With {.LogFileDirectory = m_Dir}
            Dim sites As List(Of ReportResult) = Rows(Of ReportResult)(server.Report_Serialize("7", CInt(Enums.SearchOption.MostVisitedWebsites).ToString(), m_Yesterday, m_Today, "00:00", "23:59", "ALICE", "pc0", "True", "False"))
            Assert.Equal({"www.example.com 2", "www.example.org 1"}, sites.Select(Function(r) r.Caption & " " & r.Count).OrderBy(Function(x) x).ToArray())
            Assert.Empty(Rows(Of ReportResult)(server.Report_Serialize("7", CInt(Enums.SearchOption.MostVisitedWebsites).ToString(), m_Yesterday, m_Today, "00:00", "23:59", "ali", "", "True", "True")))
            Dim logons As List(Of ReportResult) = Rows(Of ReportResult)(server.Report_Serialize("7", CInt(Enums.SearchOption.UserLogons).ToString(), m_Yesterday, m_Today, "00:00", "23:59", "", "", "True", "True"))
            Assert.Equal({"alice 2", "bob 1"}, logons.Select(Function(r) r.Caption & " " & r.Count).OrderBy(Function(x) x).ToArray())
            Dim windows As List(Of ReportResult) = Rows(Of ReportResult)(server.Report_Serialize("7", CInt(Enums.SearchOption.ActiveWindows).ToString(), m_Today, m_Today, "00:00", "23:59", "", "", "True", "True"))
            Assert.Equal("Notepad - notes.txt 600", windows.Single().Caption & " " & windows.Single().Count)
        End Sub

        <Fact>
        Public Sub Server_SearchKeepsTheTimeWindowWithItsEndMinuteAndMatchesExactly()
            Dim server As New LogManager_Server With {.LogFileDirectory = m_Dir}
            Dim found As List(Of Entry_SearchResult) = Rows(Of Entry_SearchResult)(server.Search_Serialize("example", CInt(Enums.SearchOption.Websites).ToString(), m_Yesterday, m_Today, "08:00", "08:02", CInt(Enums.SearchType.Contains).ToString()))
            Assert.Equal({"08:02:00", "08:02:30"}, found.Select(Function(r) r.EntryTime).OrderBy(Function(x) x).ToArray())
            found = Rows(Of Entry_SearchResult)(server.Search_Serialize("www.example.com", CInt(Enums.SearchOption.Websites).ToString(), m_Yesterday, m_Today, "08:03", "23:59", CInt(Enums.SearchType.ExactIncludingCase).ToString()))
            Assert.Equal({"bob", "alice"}, found.OrderBy(Function(r) r.Date).Reverse().Select(Function(r) r.User).ToArray())
            Assert.Empty(Rows(Of Entry_SearchResult)(server.Search_Serialize("www.example", CInt(Enums.SearchOption.Websites).ToString(), m_Yesterday, m_Today, "00:00", "23:59", CInt(Enums.SearchType.ExactIncludingCase).ToString())))
        End Sub

        <Fact>
        Public Sub LogFile_SearchEntriesKeepsTheDateAndTimeWindow()
            Dim log As New LogFile With {.Date = m_Yesterday, .ShortName = "alice", .ListURLEntry = New List(Of Entry_WebsiteURL) From {
                New Entry_WebsiteURL With {.URL = "www.example.com", .EntryTime = "08:02:30"}, New Entry_WebsiteURL With {.URL = "www.example.org", .EntryTime = "08:03:00"}}}
            Assert.Empty(log.SearchEntries("example", Enums.SearchOption.URLS, m_Today, m_Today, "00:00", "23:59", Enums.SearchType.CONTAINS))
            Assert.Equal({"www.example.com"}, log.SearchEntries("example", Enums.SearchOption.URLS, m_Yesterday, m_Today, "08:00", "08:02", Enums.SearchType.CONTAINS).Select(Function(r) r.Caption).ToArray())
        End Sub

    End Class

End Namespace
