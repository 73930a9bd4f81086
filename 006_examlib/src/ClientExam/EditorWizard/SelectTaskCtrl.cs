using System;
using System.Drawing;
using DevComponents.DotNetBar;
using System.Windows.Forms;

namespace ClientExam.EditorWizard
{
    /// <summary>The wizard's first page: create / edit exams, deploy an exam, or go back to the exam in progress.</summary>
    public class SelectTaskCtrl : UserControl
    {
        private readonly ClientShell _clientShell;
        private readonly ExamWizardWindow _window;
        private readonly ButtonX btnEditExam;
        private readonly ButtonX btnDeployExam;
        private readonly ButtonX btnShowFeedback;

        public event EventHandler evEditExam;
        public event EventHandler evDeployExam;
        public event EventHandler evShowFeedback;

        public SelectTaskCtrl(ClientShell clientShell, ExamWizardWindow window, bool standAlone)
        {
            _clientShell = clientShell;
            _window = window;
            btnEditExam = MakeButton("btnEditExam", ClientShell.getLanguagePhrase("Create / Edit Exams"), 0);
            btnDeployExam = MakeButton("btnDeployExam", ClientShell.getLanguagePhrase("Deploy Exam"), 1);
            btnShowFeedback = MakeButton("btnShowFeedback", ClientShell.getLanguagePhrase("Exam in Progress."), 2);
            btnDeployExam.Visible = !standAlone;
            btnShowFeedback.Visible = !standAlone && clientShell != null && clientShell.feedbackctl != null;
            btnEditExam.Click += (s, e) =>
            {
                if (!standAlone && _clientShell != null) _clientShell.StartDesigner(_window);
                if (evEditExam != null) evEditExam(this, EventArgs.Empty);
            };
            btnDeployExam.Click += (s, e) => { if (evDeployExam != null) evDeployExam(this, EventArgs.Empty); };
            btnShowFeedback.Click += (s, e) => { if (evShowFeedback != null) evShowFeedback(this, EventArgs.Empty); };
        }

        private ButtonX MakeButton(string name, string text, int row)
        {
            var b = new ButtonX { Name = name, Text = text, Size = new Size(240, 60), Location = new Point(40, 30 + row * 76), ColorTable = eButtonColor.Blue };
            Controls.Add(b);
            return b;
        }
    }
}
