using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace ClientExam.EditorWizard
{
    /// <summary>Lists the exams in the server store (GetExamSummary); Deploy sends the chosen one (DeployExamWithID).</summary>
    public class DeployExamCtrl : UserControl
    {
        private readonly ExamWizardWindow _window;
        private readonly ClientShell _clientShell;
        private readonly ListBox lstExams;
        private readonly ButtonX btnDeploy;

        public uint examToDeploy = uint.MaxValue;
        public event EventHandler evDeployed;

        public DeployExamCtrl(ExamWizardWindow window, ClientShell clientShell)
        {
            _window = window;
            _clientShell = clientShell;
            lstExams = new ListBox { Location = new Point(8, 8), Size = new Size(320, 300), Name = "lstExams", DisplayMember = "Value" };
            btnDeploy = new ButtonX { Location = new Point(336, 8), Size = new Size(120, 40), Name = "btnDeploy", Text = ClientShell.getLanguagePhrase("Deploy"), ColorTable = eButtonColor.OrangeWithBackground, Enabled = false };
            lstExams.SelectedIndexChanged += (s, e) => btnDeploy.Enabled = lstExams.SelectedItem != null;
            btnDeploy.Click += btnDeploy_Click;
            Controls.Add(lstExams);
            Controls.Add(btnDeploy);
            _ = Handle;
            ThreadPool.QueueUserWorkItem(LoadExamList);
        }

        private void LoadExamList(object state)
        {
            Dictionary<uint, string> summary = _clientShell == null ? null : _clientShell.GetExamSummary();
            if (summary == null || IsDisposed) return;
            BeginInvoke(new Action(() =>
            {
                lstExams.Items.Clear();
                foreach (KeyValuePair<uint, string> kv in summary) lstExams.Items.Add(kv);
            }));
        }

        private void btnDeploy_Click(object sender, EventArgs e)
        {
            if (!(lstExams.SelectedItem is KeyValuePair<uint, string>)) return;
            examToDeploy = ((KeyValuePair<uint, string>)lstExams.SelectedItem).Key;
            btnDeploy.Enabled = false;
            uint id = examToDeploy;
            ThreadPool.QueueUserWorkItem(o =>
            {
                _clientShell.DeployExamWithID(id);
                if (evDeployed != null) evDeployed(this, EventArgs.Empty);
            });
        }
    }
}
