using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using clientstores;
using DevComponents.DotNetBar;
using examdata.client.examProperties;

namespace ClientExam.EditorWizard
{
    /// <summary>
    /// The designer's main page: the exams of the store on the left, the questions of the chosen exam on the right
    /// (drag to re-order), with new / edit / delete / export for exams and add / edit / delete for questions.
    /// Stand-alone, New and Open make or load an exam file (massStoreLoad).
    /// </summary>
    public class ExamAndQuestionSelector : UserControl
    {
        private ClientExamMassStore _massStore;
        private readonly ListBox lstExams;
        private readonly ListBox lstQuestions;
        private readonly FlowLayoutPanel pnlExamButtons;
        private readonly FlowLayoutPanel pnlQuestionButtons;
        private int dragFrom = -1;

        public ExamDetail examCurrent { get; private set; }
        public uint uiExamProperties = uint.MaxValue;
        public uint examToExport = uint.MaxValue;
        public int iQuestionToEdit = -1;
        public int iQuestionToDelete = -1;

        public event EventHandler massStoreLoad;
        public event EventHandler evAddQuestion;
        public event EventHandler evDeleteQuestion;
        public event EventHandler evEditExam;
        public event EventHandler evEditQuestion;
        public event EventHandler ExportExam;

        public ExamAndQuestionSelector(ClientExamMassStore massStore)
        {
            _massStore = massStore;
            lstExams = new ListBox { Dock = DockStyle.Fill, Name = "lstExams", IntegralHeight = false };
            lstQuestions = new ListBox { Dock = DockStyle.Fill, Name = "lstQuestions", IntegralHeight = false, AllowDrop = true };
            pnlExamButtons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 76 };
            pnlQuestionButtons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 76 };
            var split = new SplitContainer { Dock = DockStyle.Fill, Name = "split" };
            split.Panel1.Controls.Add(lstExams);
            split.Panel1.Controls.Add(pnlExamButtons);
            split.Panel2.Controls.Add(lstQuestions);
            split.Panel2.Controls.Add(pnlQuestionButtons);
            Controls.Add(split);

            if (massStore == null || massStore.ClientShell == null)
            {
                AddButton(pnlExamButtons, "btnNewFile", "New", (s, e) => NewFile());
                AddButton(pnlExamButtons, "btnOpenFile", "Open", (s, e) => OpenFile());
            }
            AddButton(pnlExamButtons, "btnNewExam", "New Exam", (s, e) => NewExam());
            AddButton(pnlExamButtons, "btnEditExam", "Edit Exam", (s, e) => EditExam());
            AddButton(pnlExamButtons, "btnDeleteExam", "Delete Exam", (s, e) => DeleteExam());
            AddButton(pnlExamButtons, "btnExport", "Export", (s, e) => Export());
            AddButton(pnlQuestionButtons, "btnAddQuestion", "Add Question", (s, e) => { if (examCurrent != null && evAddQuestion != null) evAddQuestion(this, EventArgs.Empty); });
            AddButton(pnlQuestionButtons, "btnEditQuestion", "Edit Question", (s, e) => EditQuestion());
            AddButton(pnlQuestionButtons, "btnDeleteQuestion", "Delete Question", (s, e) => DeleteQuestion());

            lstExams.SelectedIndexChanged += (s, e) => SelectExam();
            lstQuestions.DoubleClick += (s, e) => EditQuestion();
            lstQuestions.MouseDown += (s, e) => { dragFrom = lstQuestions.IndexFromPoint(e.Location); if (dragFrom >= 0 && e.Clicks == 1) lstQuestions.DoDragDrop(dragFrom, DragDropEffects.Move); };
            lstQuestions.DragOver += (s, e) => e.Effect = DragDropEffects.Move;
            lstQuestions.DragDrop += lstQuestions_DragDrop;
            refreshExamTree();
        }

        private void AddButton(Control parent, string name, string text, EventHandler click)
        {
            var b = new ButtonX { Name = name, Text = ClientShell.getLanguagePhrase(text), Size = new Size(96, 30), ColorTable = eButtonColor.Blue };
            b.Click += click;
            parent.Controls.Add(b);
        }

        private class ExamEntry
        {
            public uint ID;
            public string Name;
            public override string ToString() { return Name; }
        }

        /// <summary>Reloads the list of exams, keeping the chosen one.</summary>
        public void refreshExamTree()
        {
            if (InvokeRequired)
            {
                BeginInvoke(new Action(refreshExamTree));
                return;
            }
            uint keep = examCurrent == null ? uint.MaxValue : examCurrent.GetID();
            lstExams.BeginUpdate();
            lstExams.Items.Clear();
            if (_massStore != null)
            {
                foreach (uint id in _massStore.getExamKeys())
                {
                    ExamDetail ex = _massStore.getExam(id);
                    if (ex == null) continue;
                    int idx = lstExams.Items.Add(new ExamEntry { ID = id, Name = string.IsNullOrEmpty(ex.Name) ? ClientShell.getLanguagePhrase("Exam") + " " + id : ex.Name });
                    if (id == keep) lstExams.SelectedIndex = idx;
                }
            }
            lstExams.EndUpdate();
            UpdateQuestionDisplay();
        }

        private void SelectExam()
        {
            var entry = lstExams.SelectedItem as ExamEntry;
            examCurrent = entry == null ? null : _massStore.getExam(entry.ID);
            UpdateQuestionDisplay();
        }

        /// <summary>Reloads the questions of the chosen exam.</summary>
        public void UpdateQuestionDisplay()
        {
            if (InvokeRequired)
            {
                BeginInvoke(new Action(UpdateQuestionDisplay));
                return;
            }
            lstQuestions.BeginUpdate();
            lstQuestions.Items.Clear();
            if (examCurrent != null)
            {
                for (int i = 0; i < examCurrent.GetNumberOfQuestions(); i++)
                {
                    Question q = examCurrent.GetQuestionByIndexInThisExam(i);
                    string text = q == null ? string.Empty : q.questionDetail.text;
                    string type = q == null ? string.Empty : ClientShell.getLanguagePhrase(ClientExamMassStore.getUIStringForType(q.answerDetail));
                    lstQuestions.Items.Add(string.Format("{0}. [{1}] {2}", i + 1, type, string.IsNullOrEmpty(text) ? string.Empty : text.Replace("\r", " ").Replace("\n", " ")));
                }
            }
            lstQuestions.EndUpdate();
        }

        private void NewExam()
        {
            if (_massStore == null) return;
            examCurrent = _massStore.AddTmpExam();
            uiExamProperties = uint.MaxValue;
            if (evEditExam != null) evEditExam(this, EventArgs.Empty);
        }

        private void EditExam()
        {
            if (examCurrent == null) return;
            uiExamProperties = examCurrent.GetID();
            if (evEditExam != null) evEditExam(this, EventArgs.Empty);
        }

        private void DeleteExam()
        {
            if (examCurrent == null) return;
            if (MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("Delete this exam?"), ClientShell.getLanguagePhrase("Delete Exam"), MessageBoxButtons.YesNo) != DialogResult.Yes) return;
            uint id = examCurrent.GetID();
            examCurrent = null;
            System.Threading.ThreadPool.QueueUserWorkItem(o => { _massStore.removeExam(id); refreshExamTree(); });
        }

        private void Export()
        {
            if (examCurrent == null) return;
            examToExport = examCurrent.GetID();
            if (ExportExam != null) ExportExam(this, EventArgs.Empty);
        }

        private void EditQuestion()
        {
            iQuestionToEdit = lstQuestions.SelectedIndex;
            if (examCurrent != null && iQuestionToEdit >= 0 && evEditQuestion != null) evEditQuestion(this, EventArgs.Empty);
        }

        private void DeleteQuestion()
        {
            iQuestionToDelete = lstQuestions.SelectedIndex;
            if (examCurrent != null && iQuestionToDelete >= 0 && evDeleteQuestion != null) evDeleteQuestion(this, EventArgs.Empty);
        }

        private void lstQuestions_DragDrop(object sender, DragEventArgs e)
        {
            int to = lstQuestions.IndexFromPoint(lstQuestions.PointToClient(new Point(e.X, e.Y)));
            if (examCurrent == null || dragFrom < 0 || to < 0 || to == dragFrom) return;
            examCurrent.MoveQuestion(dragFrom, to);
            examCurrent.UpdateExamInStoreUIThreadSafe(null);
            UpdateQuestionDisplay();
            lstQuestions.SelectedIndex = to;
        }

        public void exportImportStart()
        {
            Enabled = false;
        }

        public void exportImportEnd(bool reload)
        {
            if (InvokeRequired)
            {
                BeginInvoke(new Action<bool>(exportImportEnd), reload);
                return;
            }
            Enabled = true;
            if (reload) refreshExamTree();
        }

        private void NewFile()
        {
            using (var dlg = new SaveFileDialog { Filter = "*.xml|*.xml" })
            {
                if (dlg.ShowDialog(this) != DialogResult.OK) return;
                LoadStore(ClientExamMassStore.newClientExamMassStore(true), dlg.FileName);
            }
        }

        private void OpenFile()
        {
            using (var dlg = new OpenFileDialog { Filter = "*.xml|*.xml" })
            {
                if (dlg.ShowDialog(this) != DialogResult.OK) return;
                LoadStore(ClientExamMassStore.PopulateFromXMLStr(null, File.ReadAllText(dlg.FileName), true), dlg.FileName);
            }
        }

        /// <summary>Stand-alone: works on the exam file at path from now on.</summary>
        internal void LoadStore(ClientExamMassStore store, string path)
        {
            store.StorePath = path;
            _massStore = store;
            examCurrent = null;
            refreshExamTree();
            if (massStoreLoad != null) massStoreLoad(store, EventArgs.Empty);
        }
    }
}
