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
using Xunit;

namespace Product.Tests.ExamUI
{
    // The exam shell is one per process (ClientShell.getClientShell), so all its tests share one fixture and run in turn.
    public sealed class ExamShellFixture : IDisposable
    {
        public readonly Form Host;
        public readonly ClientShell Shell;
        public readonly List<string> Sent = new List<string>();
        readonly string root = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "xunit_examui_" + Guid.NewGuid().ToString("N"))).FullName;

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
            Shell.MessageToSend += (s, e) => { lock (Sent) Sent.Add(e.Message); return bool.TrueString; };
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

        [Fact]
        public void QuestionEditWizard_AddChoiceAndSave_StoresTheQuestionOnServer()
        {
            string name = "Edit " + Guid.NewGuid();
            var (store, exam, q) = NewExam(name);
            using (var wnd = new ExamWizardWindow(f.Host, f.Shell))
            {
                wnd.Show();
                wnd.StartEditor(store);
                var exams = Find<ListBox>(wnd, l => l.Name == "lstExams" && l.Items.Cast<object>().Any(o => o.ToString() == name));
                exams.SelectedIndex = exams.Items.Cast<object>().ToList().FindIndex(o => o.ToString() == name);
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
            foreach (string type in Question.getListOfTypes())
            {
                var ans = Question.getAnswer(store, type);
                Assert.NotNull(ControlManager.GetControl(ans, f.Host));
                Assert.Contains(ControlManager.GetEditControl(ans, f.Host).GetType().GetInterfaces(), i => i.Name == "IEditMode");
            }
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
            old.AddQuestion(q1);
            old.AddQuestion(q2);

            var converted = ClientExamMassStore.ConvertOldExamFormatToNew(old.GetSerialized(), "Old exam");
            var oldExam = converted.getExam(0);
            Assert.Equal(2, oldExam.GetNumberOfQuestions());
            var mc = Assert.IsType<MultiChoice>(oldExam.GetQuestionByIndexInThisExam(0).answerDetail);
            Assert.Equal("Paris", mc.getAnswer(mc.getCorrectAnswer(0)).Text);
            Assert.IsType<Essay>(oldExam.GetQuestionByIndexInThisExam(1).answerDetail);

            var store = f.Run(() => ClientExamMassStore.getClientExamMassStore(f.Shell, true));
            uint id = f.Run(() => store.ImportNewExam(oldExam, true));
            var onServer = ServerExamMassStore().getExam(id);
            Assert.Equal(2, onServer.questionsStoreIndexIds.Count);
            Assert.IsType<Essay>(ServerExamMassStore().getQuestion(onServer.questionsStoreIndexIds[1]).answerDetail);
        }

        [Fact]
        public void TakingAnExam_AnswersReportedAndMarkedInFeedback()
        {
            var (store, exam, q) = NewExam("Take");
            var deployed = f.Run(() => ClientExamMassStore.getClientExamMassStore(f.Shell, true));
            lock (f.Sent) f.Sent.Clear();
            var taker = new WindowExamTaker(deployed.getExam(exam.GetID()), f.Shell);
            taker.Show();
            Find<CheckBox>(taker, c => 1.Equals(c.Tag)).Checked = true;
            Find<ButtonX>(taker, b => b.Name == "btnFinish").PerformClick();
            string status = null;
            ExamShellFixture.Pump(() => (status = f.Sent.ToArray().FirstOrDefault(m => m.StartsWith("SendToStatusClient@") && m.Contains("@True@"))) != null);
            Assert.True(taker.IsDisposed || !taker.Visible);

            var fb = new FeedbackCtrl(f.Shell, new List<string> { f.Shell.strUserName }, new LabelX());
            fb.setDeployedExam(f.Run(() => ClientExamMassStore.getClientExamMassStore(f.Shell, true)), exam.GetID());
            fb.UpdateMessage(status.Split('@').Skip(1).ToArray());
            Assert.Equal(2, fb.GetMark(f.Shell.strUserName));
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

        static serverstores.ServerExamMassStore ServerExamMassStore() => serverstores.ServerExamMassStore.getServerExamMassStore();
    }
}
