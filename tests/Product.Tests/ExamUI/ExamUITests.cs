using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using ClientExam;
using clientstores;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using ExamClient.UserControls;
using examlib;
using examlib.UserControls;
using examlib.UserControls.MultiChoiceUI;
using ClientExam.QuestionWizard.ChoiceEditPanels;
using ServerExam;
using ClientExam.GeneralUseControls;
using Xunit;

namespace Product.Tests.ExamUI
{
    // The exam shell is one per process (ClientShell.getClientShell), so all its tests share one fixture and run in turn.
    public sealed class ExamShellFixture : IDisposable
    {
        public readonly Form Host;
        public readonly ClientShell Shell;
        public readonly string root = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "xunit_examui_" + Guid.NewGuid().ToString("N"))).FullName;

        public ExamShellFixture()
        {
            examdata.StaticValues.FileSendPath = Path.Combine(root, "send") + Path.DirectorySeparatorChar;
            examdata.StaticValues.FileRecvPath = Path.Combine(root, "recv") + Path.DirectorySeparatorChar;
            var server = new ServerShell();
            server.SetStoreLocation(Path.Combine(root, "store"));
            serverstores.ServerExamMassStore.resetMassStore();
            Host = new Form { ShowInTaskbar = false };
            _ = Host.Handle;
            Shell = ExamHost.Program.Connect(server, Host);
        }

        // Store commands wait for the answer that comes back through the UI thread: run them on a worker and pump here.
        public T Run<T>(Func<T> f)
        {
            var task = Task.Run(f);
            Pump(() => task.IsCompleted);
            return task.Result;
        }

        public void Run(Action a) => Run(() => { a(); return 0; });

        public static void Pump(Func<bool> until, int ms = 20000)
        {
            var end = DateTime.Now.AddMilliseconds(ms);
            while (!until())
            {
                if (DateTime.Now > end) throw new TimeoutException();
                Application.DoEvents();
                System.Threading.Thread.Sleep(5);
            }
        }

        public void Dispose()
        {
            Shell.Dispose();
            Host.Dispose();
            serverstores.ServerExamMassStore.resetMassStore();
            try { Directory.Delete(root, true); } catch (IOException) { }
        }
    }

    // alone: the server store and the file-send folders are process-wide (the ExamData tests use them too)
    [CollectionDefinition("ExamShell", DisableParallelization = true)]
    public class ExamShellCollection : ICollectionFixture<ExamShellFixture> { }

    [Collection("ExamShell")]
    public class ExamUITests
    {
        readonly ExamShellFixture f;
        public ExamUITests(ExamShellFixture fixture) { f = fixture; }

        static IEnumerable<Control> All(Control c) => c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x)));

        // an exam with one multiple-choice question (choice 1 correct, 2 marks) stored on the server through the shell
        (ClientExamMassStore store, ExamDetail exam, Question q) NewExam(string name)
        {
            var store = f.Run(() => ClientExamMassStore.getClientExamMassStore(f.Shell, true));
            var exam = f.Run(() => store.AddExam());
            var q = f.Run(() => store.AddQuestion());
            q.questionDetail = new QuestionDetail(store, "Which is two?", new List<uint>());
            var mc = new MultiChoice(store);
            mc.SetDefaults();
            mc.MarksPerItem = 2;
            for (int i = 0; i < 3; i++) mc.addAnswer(new Item(store, (i + 1).ToString(), uint.MaxValue), i, i == 1);
            q.answerDetail = mc;
            exam.Name = name;
            exam.AddQuestion(q, 0);
            f.Run(() => { store.updateQuestion(q.GetID(), q); store.updateExam(exam.GetID(), exam); });
            return (store, exam, q);
        }

        [Fact]
        public void Designer_StoresExamAndQuestionOnServer_AndListsThem()
        {
            var (store, exam, q) = NewExam("Numbers");
            var server = ServerExamMassStore().getExam(exam.GetID());
            Assert.Equal("Numbers", server.Name);
            Assert.Equal(q.GetID(), server.questionsStoreIndexIds.Single());
            Assert.IsType<MultiChoice>(ServerExamMassStore().getQuestion(q.GetID()).answerDetail);

            using (var wnd = new ExamWizardWindow(f.Host, f.Shell))
            {
                wnd.Show();
                wnd.StartEditor(f.Run(() => ClientExamMassStore.getClientExamMassStore(f.Shell, true)));
                ExamShellFixture.Pump(() => All(wnd).OfType<ListBox>().Any(l => l.Name == "lstExams" && l.Items.Count > 0));
                var exams = All(wnd).OfType<ListBox>().First(l => l.Name == "lstExams");
                Assert.Contains("Numbers", exams.Items.Cast<object>().Select(o => o.ToString()));
            }
        }

        static void MouseUp(Control c) =>
            typeof(Control).GetMethod("OnMouseUp", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                .Invoke(c, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0) });

        static T Find<T>(Control root, Func<T, bool> match = null) where T : Control
        {
            T found = null;
            ExamShellFixture.Pump(() => (found = All(root).OfType<T>().FirstOrDefault(x => match == null || match(x))) != null);
            return found;
        }

        // the designer, with the named exam chosen in its list
        ExamWizardWindow OpenDesigner(ClientExamMassStore store, string name)
        {
            var wnd = new ExamWizardWindow(f.Host, f.Shell);
            wnd.Show();
            wnd.StartEditor(store);
            var exams = Find<ListBox>(wnd, l => l.Name == "lstExams" && l.Items.Cast<object>().Any(o => o.ToString() == name));
            exams.SelectedIndex = exams.Items.Cast<object>().ToList().FindIndex(o => o.ToString() == name);
            return wnd;
        }

        [Fact]
        public void QuestionEditWizard_AddChoiceAndSave_StoresTheQuestionOnServer()
        {
            string name = "Edit " + Guid.NewGuid();
            var (store, exam, q) = NewExam(name);
            using (var wnd = OpenDesigner(store, name))
            {
                Find<ListBox>(wnd, l => l.Name == "lstQuestions" && l.Items.Count == 1).SelectedIndex = 0;
                Find<ButtonX>(wnd, b => b.Name == "btnEditQuestion").PerformClick();

                var wizard = Find<QuestionEditWizard>(wnd);
                Find<EditMultiChoice>(wizard);
                wizard.setStage(0);
                Find<ButtonX>(Find<EditPanelChoiceChoices>(wizard), b => b.Name == "btnAdd").PerformClick();
                wizard.setStage(2);
                Assert.NotNull(Find<EditPanelChoiceCorrect>(wizard));
                MouseUp(Find<ButtonX>(wizard, b => b.Name == "btnSaveAndExit"));
                ExamShellFixture.Pump(() => ((MultiChoice)ServerExamMassStore().getQuestion(q.GetID()).answerDetail).AnswerCount == 4);
            }
        }

        [Fact]
        public void AddQuestion_ChosenTypeOpensTheEditor_AndTheQuestionTextIsSaved()
        {
            string name = "Add " + Guid.NewGuid();
            var (store, _, _) = NewExam(name);
            using (var wnd = OpenDesigner(store, name))
            {
                Find<ButtonX>(wnd, b => b.Name == "btnAddQuestion").PerformClick();
                var selector = Find<ClientExam.EditorWizard.QuestionTypeSelector>(wnd);
                Find<ButtonX>(selector, b => b.Name == "btn" + Essay.XML_ClassTag).PerformClick();

                var wizard = Find<QuestionEditWizard>(wnd);
                Find<TextBoxX>(wizard, t => t.Name == "txtEditText").Text = "Describe rain";
                ((Essay)selector.SelectedQuestion.answerDetail).MarkLater = true;
                MouseUp(Find<ButtonX>(wizard, b => b.Name == "btnSaveAndExit"));
                ExamShellFixture.Pump(() => ServerExamMassStore().getQuestion(selector.SelectedQuestion.GetID()).questionDetail?.text == "Describe rain");
            }
        }

        [Fact]
        public void AnswerControls_PickedPerType_MultiChoiceAnsweredAndMarked()
        {
            var (store, exam, q) = NewExam("Answer");
            using (var form = new Form())
            {
                var qa = new QuestionAndAnswerControl(false) { Dock = DockStyle.Fill };
                form.Controls.Add(qa);
                form.Show();
                qa.QuestionToDisplay = q;
                var ctrl = Assert.IsType<MultiChoiceCtrl>(qa.AnswerControl);
                Find<CheckBox>(ctrl, c => 1.Equals(c.Tag)).Checked = true;
                var mc = (MultiChoice)q.answerDetail;
                Assert.Equal(new[] { 1 }, Enumerable.Range(0, 3).Where(mc.UserAnswersContains));
                Assert.Equal(2, mc.mark());
            }

            // pictures the answers name: one no longer in the store (the text stays) and a line, shrunk below a pixel high
            var mem = ClientExamMassStore.ConvertOldExamFormatToNew(new ExamDll.Exam().GetSerialized(), "Pictures");
            var line = new AttachmentItem { AttachType = AttachmentType.IMAGE, FileName = "line.png" };
            using (var bmp = new Bitmap(1000, 1)) using (var ms = new MemoryStream()) { bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png); line.rawFile = ms.ToArray(); }
            var choices = new MultiChoice(mem);
            choices.addAnswer(new Item(mem, "gone", 77), 0, true);
            var match = new Match(mem);
            match.addAnswer(new ItemLocation(mem, new Point(8, 8), new Size(60, 40), "gone", 77), 0);
            var hotspot = new HotSpot(mem);
            hotspot.setBackgroundImage(mem.getFileStore().addFile(line).GetID());
            foreach (var detail in new AnswerDetail[] { choices, match, hotspot })
                using (var form = new Form())
                {
                    var qa = new QuestionAndAnswerControl(false) { Dock = DockStyle.Fill };
                    form.Controls.Add(qa);
                    form.Show();
                    var shown = mem.AddQuestion();
                    shown.questionDetail = new QuestionDetail(mem, "Pick", new List<uint>());
                    shown.answerDetail = detail;
                    qa.QuestionToDisplay = shown;
                    // the picture lookup each answer control queues, run here in turn: a picture missing from the store leaves the text alone
                    if (detail == choices) { var chk = Find<CheckBox>(qa.AnswerControl); chk.BackgroundImage = new Bitmap(1, 1); examlib.Usercontrols.DrawingUtils.SetDisplayImageThreaded(new object[] { 77u, chk, mem }); Assert.Null(chk.BackgroundImage); }
                    if (detail == match) { var pic = Find<PictureBox>(qa.AnswerControl); pic.Image = null; examlib.Usercontrols.DrawingUtils.SetPicBoxImageThreaded(new object[] { 77u, pic, mem, "gone", pic.Font }); Assert.NotNull(pic.Image); }
                    if (detail == hotspot) { ExamShellFixture.Pump(() => qa.AnswerControl.MinimumSize.Width > 0); Assert.InRange(qa.AnswerControl.MinimumSize.Width, 1, qa.WidthAnswer); }
                }

            foreach (string type in Question.getListOfTypes())
            {
                var ans = Question.getAnswer(store, type);
                Assert.NotNull(ControlManager.GetControl(ans, f.Host));
                Assert.Contains(ControlManager.GetEditControl(ans, f.Host).GetType().GetInterfaces(), i => i.Name == "IEditMode");
            }
        }

        [Fact]
        public void OrderRankCtrl_CalcMinSize_KeepsTheSizeOnTheAnswer()
        {
            var s = new Product.Tests.ExamData.MemStore();
            var o = new OrderRank(s);
            for (int i = 0; i < 3; i++) o.addAnswer(new Item(s, "step" + i));
            using (var ctrl = new examlib.UserControls.OrderRankUI.OrderRankCtrl())
            {
                ctrl.QuestionToDisplay = new Question(0, s) { answerDetail = o };
                ctrl.calcMinSize();
            }
            Assert.Equal(new Size(220 + 16, (40 + 8) * 3 + 8), o.MinSize);
        }

        [Fact]
        public void PreviewMarkAndPrint_ShowMarkTakeTheTeachersMarkAndListQuestions()
        {
            var (store, exam, q) = NewExam("Mark");
            ((MultiChoice)q.answerDetail).addUserAnswer(1);
            using (var dlg = new QuestionPreviewAndMark(q, QuestionPreviewAndMark.Type.Mark))
            {
                dlg.Show();
                var box = Find<ComboBoxEx>(dlg);
                Assert.Equal("2", box.Text);
                Assert.Equal(3, box.Items.Count);
                box.Text = "1";
                Find<ButtonX>(dlg, b => b.Name == "btnAccept").PerformClick();
                Assert.Equal(DialogResult.Yes, dlg.DialogResult);
                Assert.Equal(1, dlg.newMark);
            }
            using (var print = new PrintDisplay { Size = new Size(600, 400) })
            {
                print.ExamToDisplay = exam;
                Assert.Equal("Which is two?", Find<Label>(print, l => l.Name == "QuestionTextLabel").Text);
                Assert.Equal("Question 1", All(print).OfType<LabelX>().Single(l => l.Text.StartsWith("Question ")).Text);
            }
        }

        [Fact]
        public void ClientStore_OldFormatExamConvertedAndImportedToServer()
        {
            var old = new ExamDll.Exam { Examinee = "pupil" };
            var q1 = new ExamDll.Question("Capital of France?", 1) { QuestionType = ExamDll.EQuestionType.TYPE_MULTIPLECHOICE_1 };
            q1.PossibleAnswers.Add('a', new ExamDll.Answer("Paris", true));
            q1.PossibleAnswers.Add('b', new ExamDll.Answer("Rome", false));
            var q2 = new ExamDll.Question("Describe rain", 2) { QuestionType = ExamDll.EQuestionType.TYPE_WRITTEN };
            string png;
            using (var bmp = new Bitmap(4, 3)) using (var ms = new MemoryStream()) { bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png); png = BitConverter.ToString(ms.ToArray()).Replace("-", ""); }
            var q3 = new ExamDll.Question("{\\rtf1\\ansi Look {\\pict{\\*\\blipuid 00112233445566778899aabbccddeeff}\\pngblip\\picw4\\pich3\\picwgoal60\\pichgoal45 \n" + png + "}}", 3) { QuestionType = ExamDll.EQuestionType.TYPE_WRITTEN };
            var q4 = new ExamDll.Question("{\\rtf1\\ansi Look {\\pict\\pngblip\\picw4\\pich3\\picwgoal60\\pichgoal45 " + png + "}}", 4) { QuestionType = ExamDll.EQuestionType.TYPE_WRITTEN };
            old.AddQuestion(q1);
            old.AddQuestion(q2);
            old.AddQuestion(q3);
            old.AddQuestion(q4);

            var converted = ClientExamMassStore.ConvertOldExamFormatToNew(old.GetSerialized(), "Old exam");
            var oldExam = converted.getExam(0);
            Assert.Equal(4, oldExam.GetNumberOfQuestions());
            Assert.Equal(1, oldExam.GetQuestionByIndexInThisExam(2).questionDetail.getNumOfAttachments()); // the picture in its RTF
            Assert.Equal(1, oldExam.GetQuestionByIndexInThisExam(3).questionDetail.getNumOfAttachments()); // its hex data after a space alone
            var mc = Assert.IsType<MultiChoice>(oldExam.GetQuestionByIndexInThisExam(0).answerDetail);
            Assert.Equal("Paris", mc.getAnswer(mc.getCorrectAnswer(0)).Text);
            Assert.IsType<Essay>(oldExam.GetQuestionByIndexInThisExam(1).answerDetail);

            var store = f.Run(() => ClientExamMassStore.getClientExamMassStore(f.Shell, true));
            uint id = f.Run(() => store.ImportNewExam(oldExam, true));
            var onServer = ServerExamMassStore().getExam(id);
            Assert.Equal(4, onServer.questionsStoreIndexIds.Count);
            Assert.IsType<Essay>(ServerExamMassStore().getQuestion(onServer.questionsStoreIndexIds[1]).answerDetail);
        }

        [Fact]
        public void TakeMode_SendExamOpensTheWindow_StopExamSendsTheMarkedAnswerBack()
        {
            var (store, exam, q) = NewExam("Take");
            ExamHost.Program.Take(f.Shell, exam.GetID().ToString());
            WindowExamTaker taker = null;
            ExamShellFixture.Pump(() => (taker = Application.OpenForms.OfType<WindowExamTaker>().FirstOrDefault()) != null);
            Assert.Equal("Taltetra - Take", taker.Text);
            Find<CheckBox>(taker, c => 1.Equals(c.Tag)).Checked = true;

            var fb = new FeedbackCtrl(f.Shell, new List<string> { f.Shell.strUserName }, new LabelX());
            fb.setDeployedExam(f.Run(() => ClientExamMassStore.getClientExamMassStore(f.Shell, true)), exam.GetID());
            f.Shell.feedbackctl = fb;
            try
            {
                f.Shell.CommandToClient("ExamHost\x01StopExam");
                ExamShellFixture.Pump(() => fb.GetMark(f.Shell.strUserName) >= 0);
                Assert.Equal(2, fb.GetMark(f.Shell.strUserName));
                Assert.True(taker.IsDisposed || !taker.Visible);
            }
            finally
            {
                f.Shell.feedbackctl = null;
                // the student's client ends here: the shell would otherwise bring its closed window to the front for the teacher's later calls
                typeof(ClientShell).GetField("takerClient", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).SetValue(f.Shell, null);
            }
        }

        [Fact]
        public void IPadResponse_MergesTheIPadAnswerIntoFeedback()
        {
            var (store, exam, q) = NewExam("IPad");
            string xml = f.Run(() => f.Shell.GetIPADxmlFromID(exam.GetID()));
            var ipad = new ExamDll.Exam();
            ipad.LoadSerialize(xml);
            ipad.Questions[0].PossibleAnswers.Values.Single(a => a.TheAnswer == "2").Selected = true;
            ipad.CurrentQuestionArrayNumber = 0;
            string answer = ipad.GetSerialized();

            var fb = new FeedbackCtrl(f.Shell, new List<string> { "ipad" }, new LabelX());
            fb.setDeployedExam(f.Run(() => ClientExamMassStore.getClientExamMassStore(f.Shell, true)), exam.GetID());
            f.Shell.feedbackctl = fb;
            try
            {
                f.Shell.IPadResponse(ref answer, "ipad");
                ExamShellFixture.Pump(() => fb.GetMark("ipad") >= 0);
                Assert.Equal(2, fb.GetMark("ipad"));
            }
            finally { f.Shell.feedbackctl = null; }
        }

        [Fact]
        public void StatusUpdateArrivingWhileACommandWaits_TheCommandStillGetsItsAnswer()
        {
            var (store, exam, q) = NewExam("Status");
            string status = "SendToStatusClient@pc1@7";
            f.Shell.CommandResponse(ref status); // a student's status reaches the UI thread before the command's answer
            var sent = typeof(ClientShell).GetField("lastCommandSent", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
            var command = Task.Run(() => f.Shell.getExamById(exam.GetID()));
            System.Threading.SpinWait.SpinUntil(() => sent.GetValue(f.Shell) != null, 10000);
            ExamShellFixture.Pump(() => command.IsCompleted);
            Assert.Contains("Status", command.Result);
        }

        // Answers the modal dialogs that open next on this thread in turn. A dialog nothing was queued for, or one still
        // open 10 s after its answer, is noted and every dialog closed, so the test fails instead of hanging.
        static Timer AnswerDialogs(List<string> unexpected, params Action<Form>[] answers)
        {
            var queue = new Queue<Action<Form>>(answers);
            var answered = new Dictionary<Form, DateTime>();
            var timer = new Timer { Interval = 30 };
            timer.Tick += (s, e) =>
            {
                var dialogs = Application.OpenForms.Cast<Form>().Where(d => d.Modal && d.Visible).ToArray();
                var dlg = dialogs.FirstOrDefault(d => !answered.ContainsKey(d));
                var stuck = dialogs.FirstOrDefault(d => answered.TryGetValue(d, out var t) && DateTime.Now - t > TimeSpan.FromSeconds(10));
                if (dlg != null && queue.Count > 0) { answered[dlg] = DateTime.Now; var a = queue.Dequeue(); dlg.BeginInvoke(new Action(() => a(dlg))); }
                else if ((dlg ?? stuck) != null) { unexpected.Add((dlg ?? stuck).Text); foreach (var d in dialogs.AsEnumerable().Reverse()) d.Close(); }
            };
            timer.Start();
            return timer;
        }

        // answers Mono's open dialog: the file name goes in its one editable combo box
        static Action<Form> FileName(string path) => d =>
        {
            All(d).OfType<ComboBox>().First(c => c.GetType() == typeof(ComboBox) && c.DropDownStyle != ComboBoxStyle.DropDownList).Text = path;
            Press(d, "Open");
        };

        static void Press(Form dlg, string text) => All(dlg).OfType<Button>().First(b => b.Text.Replace("&", "") == text).PerformClick();

        [Fact]
        public void StandAlone_OpenedExamFileListed_ChangesSavedToTheFile()
        {
            var (store, exam, q) = NewExam("Local");
            string file = Path.Combine(Directory.CreateDirectory(Path.Combine(f.root, "local")).FullName, "exams.xml");
            File.WriteAllText(file, new ServerShell().ExamCommand("GetMassStore").Split('\x01')[1]);
            Func<ClientExamMassStore> saved = () => ClientExamMassStore.PopulateFromXMLStr(null, File.ReadAllText(file), true);
            Assert.Equal("Local", saved().getExam(exam.GetID()).Name);

            var unexpected = new List<string>();
            using (var wnd = new ExamWizardWindow(f.Host, f.Shell, true))
            using (AnswerDialogs(unexpected, FileName(file), d => Press(d, "Yes")))
            {
                wnd.Show();
                Find<ButtonX>(wnd, b => b.Name == "btnEditExam").PerformClick();
                Find<ButtonX>(wnd, b => b.Name == "btnOpenFile").PerformClick();
                var exams = Find<ListBox>(wnd, l => l.Name == "lstExams" && l.Items.Count > 0);
                exams.SelectedIndex = exams.Items.Cast<object>().ToList().FindIndex(o => o.ToString() == "Local");
                Find<ButtonX>(wnd, b => b.Name == "btnDeleteExam").PerformClick();
                ExamShellFixture.Pump(() => { try { return saved().getExam(exam.GetID()) == null; } catch (Exception e) when (e is IOException || e is System.Xml.XmlException) { return false; } }); // written on a worker
                Assert.Null(saved().getQuestion(q.GetID()));
                Assert.Empty(unexpected);
            }
            Assert.NotNull(ServerExamMassStore().getExam(exam.GetID()));
        }

        [Fact]
        public void Attachments_ImportUploadsOver027_DuplicateReused_FileControlListsIt()
        {
            var (store, exam, q) = NewExam("Attach");
            string name = "pic" + Guid.NewGuid().ToString("N") + ".png";
            string png = Path.Combine(Directory.CreateDirectory(Path.Combine(f.root, "pics")).FullName, name);
            using (var bmp = new Bitmap(40, 30)) { using (var g = Graphics.FromImage(bmp)) g.Clear(Color.Red); bmp.Save(png, System.Drawing.Imaging.ImageFormat.Png); }
            var open = FileName(png);
            Func<AttachmentItem> onServer = () => { var fs = ServerExamMassStore().getFileStore(); return fs.GetKeys().Select(fs.getFileByID).FirstOrDefault(a => a.FileName == name); };

            var unexpected = new List<string>();
            uint id;
            bool reused = false;
            using (var dlg = new EditAttachSelectDialog(f.Host, store, AttachmentType.IMAGE))
            using (AnswerDialogs(unexpected, open, open, d => { reused = d is ImageChoiceDialogBox; Find<ButtonX>(d, b => b.Name == "btn1").PerformClick(); }))
            {
                dlg.Show();
                var import = Find<ButtonX>(dlg, b => b.Name == "btnImport");
                import.PerformClick();
                ExamShellFixture.Pump(() => onServer() != null && import.Enabled);
                id = onServer().GetID();
                Assert.Equal(File.ReadAllBytes(png), onServer().rawFile);

                Find<ListView>(dlg).SelectedItems.Clear();
                import.PerformClick();
                ExamShellFixture.Pump(() => reused && dlg.FileID == id);
                Assert.Single(ServerExamMassStore().getFileStore().GetKeys(), k => ServerExamMassStore().getFileStore().getFileByID(k).FileName == name);
                Assert.Empty(unexpected);
            }

            q.questionDetail.addAttachment(id);
            f.Run(() => store.updateQuestion(q.GetID(), q));
            var fresh = f.Run(() => ClientExamMassStore.getClientExamMassStore(f.Shell, true));
            using (var form = new Form())
            {
                var files = new examlib.UserControls.QuestionUI.FileControl();
                form.Controls.Add(files);
                form.Show();
                files.setFiles(fresh.getQuestion(q.GetID()));
                var grid = Find<DataGridViewX>(files);
                ExamShellFixture.Pump(() => grid.Rows.Count == 1);
                Assert.Equal(name, grid.Rows[0].Cells[0].Value);
                Assert.Equal(File.ReadAllBytes(png), ((AttachmentItem)grid.Rows[0].Tag).rawFile);

                files.setFiles(NewExam("No attachments").q); // the next question's files replace the rows
                ExamShellFixture.Pump(() => grid.Rows.Count == 0);
            }
        }

        static serverstores.ServerExamMassStore ServerExamMassStore() => serverstores.ServerExamMassStore.getServerExamMassStore();
    }
}
