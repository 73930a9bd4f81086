using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using clientstores;
using DevComponents.DotNetBar;
using examdata.client.examProperties;

namespace ClientExam.EditorWizard
{
    /// <summary>One button per answer type; the chosen type becomes a new question in the store (AddQuestion).</summary>
    public class QuestionTypeSelector : UserControl
    {
        private readonly ClientExamMassStore _massStore;

        public Question SelectedQuestion { get; private set; }
        public event EventHandler QuestionSelected;

        public QuestionTypeSelector(ClientExamMassStore massStore, ClientShell clientShell, ExamWizardWindow window)
        {
            _massStore = massStore;
            string[] types = Question.getListOfTypes();
            for (int i = 0; i < types.Length; i++)
            {
                string type = types[i];
                var b = new ButtonX
                {
                    Name = "btn" + type,
                    Text = ClientShell.getLanguagePhrase(ClientExamMassStore.getUIStringForType(Question.getAnswer(massStore, type))),
                    Size = new Size(160, 48),
                    Location = new Point(8 + (i % 4) * 168, 8 + (i / 4) * 56),
                    ColorTable = eButtonColor.Blue,
                    Tag = type
                };
                b.Click += (s, e) => { Enabled = false; ThreadPool.QueueUserWorkItem(AddQuestionThreaded, type); };
                Controls.Add(b);
            }
        }

        private void AddQuestionThreaded(object type)
        {
            Question q = _massStore.AddQuestion();
            if (q == null || q.GetID() == uint.MaxValue) return;
            q.questionDetail = new QuestionDetail(_massStore);
            q.answerDetail = Question.getAnswer(_massStore, (string)type);
            q.answerDetail.SetDefaults();
            q.updateMeInStore();
            SelectedQuestion = q;
            if (QuestionSelected != null) QuestionSelected(this, EventArgs.Empty);
        }
    }
}
