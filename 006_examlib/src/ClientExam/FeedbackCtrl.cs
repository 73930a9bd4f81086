using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using clientstores;
using DevComponents.DotNetBar;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using utils;

namespace ClientExam
{
    /// <summary>
    /// The teacher's view of an exam in progress: one row per student with the question reached, the time taken,
    /// finished or not, and the mark of the answers received so far (SendToStatusClient updates); End Exam stops it.
    /// </summary>
    public class FeedbackCtrl : UserControl
    {
        private const int argUser = 1, argExamID = 2, argStartTime = 3, argExamTime = 4, argFinished = 5, argRandomOrder = 6,
            argPrevQuestion = 7, argCurQuestion = 8, argAnswerXML = 10, argComputer = 12;

        private readonly ClientShell _clientShell;
        private readonly LabelX _infoLabel;
        private readonly ListView lvStudents;
        private readonly ButtonX btnEndExam;
        private readonly ButtonX btnClose;
        private ClientExamMassStore _massStore;
        private uint _examID = uint.MaxValue;
        private readonly Dictionary<string, Dictionary<int, int>> marks = new Dictionary<string, Dictionary<int, int>>();

        public event EventHandler closeFeedbackControl;
        public event EventHandler EndExam;

        public bool examInProgress { get; private set; }

        public FeedbackCtrl(ClientShell clientShell, List<string> iTickedUsers, LabelX infoLabel)
        {
            _clientShell = clientShell;
            _infoLabel = infoLabel;
            lvStudents = new ListView { Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true, Name = "lvStudents" };
            lvStudents.Columns.Add(ClientShell.getLanguagePhrase("Student"), 160);
            lvStudents.Columns.Add(ClientShell.getLanguagePhrase("Computer"), 120);
            lvStudents.Columns.Add(ClientShell.getLanguagePhrase("Question"), 80);
            lvStudents.Columns.Add(ClientShell.getLanguagePhrase("Time"), 80);
            lvStudents.Columns.Add(ClientShell.getLanguagePhrase("Finished"), 80);
            lvStudents.Columns.Add(ClientShell.getLanguagePhrase("Mark"), 80);
            var pnlButtons = new Panel { Dock = DockStyle.Bottom, Height = 44 };
            btnEndExam = new ButtonX { Text = ClientShell.getLanguagePhrase("End Exam"), Location = new Point(8, 6), Size = new Size(110, 32), Name = "btnEndExam", ColorTable = eButtonColor.OrangeWithBackground };
            btnClose = new ButtonX { Text = ClientShell.getLanguagePhrase("Close"), Location = new Point(126, 6), Size = new Size(110, 32), Name = "btnClose", ColorTable = eButtonColor.Blue };
            btnEndExam.Click += btnEndExam_Click;
            btnClose.Click += (s, e) => { if (closeFeedbackControl != null) closeFeedbackControl(this, EventArgs.Empty); };
            pnlButtons.Controls.Add(btnEndExam);
            pnlButtons.Controls.Add(btnClose);
            Controls.Add(lvStudents);
            Controls.Add(pnlButtons);
            if (iTickedUsers != null)
            {
                examInProgress = true;
                foreach (string user in iTickedUsers) GetRow(user);
            }
            _ = Handle;
        }

        /// <summary>The exam that was sent, so that the answers coming back can be marked.</summary>
        public void setDeployedExam(ClientExamMassStore massStore, uint examID)
        {
            _massStore = massStore;
            _examID = examID;
            examInProgress = true;
        }

        private ListViewItem GetRow(string user)
        {
            ListViewItem row = lvStudents.Items[user];
            if (row == null)
            {
                row = new ListViewItem(new[] { user, "", "", "", "", "" }) { Name = user };
                lvStudents.Items.Add(row);
            }
            return row;
        }

        private delegate void delUpdateMessage(string[] args);

        /// <summary>A student's state: user, exam, start, time taken, finished, order, previous/current question, time on it, answer XML, name, computer, port.</summary>
        public void UpdateMessage(string[] args)
        {
            if (InvokeRequired)
            {
                BeginInvoke(new delUpdateMessage(UpdateMessage), new object[] { args });
                return;
            }
            if (args == null || args.Length <= argAnswerXML || string.IsNullOrEmpty(args[argUser])) return;
            string user = args[argUser];
            int examTime, prevQ, curQ;
            int.TryParse(args[argExamTime], out examTime);
            int.TryParse(args[argPrevQuestion], out prevQ);
            int.TryParse(args[argCurQuestion], out curQ);
            bool finished;
            bool.TryParse(args[argFinished], out finished);

            int mark = MarkAnswer(user, args[argRandomOrder], prevQ, args[argAnswerXML]);
            ListViewItem row = GetRow(user);
            if (args.Length > argComputer && !string.IsNullOrEmpty(args[argComputer])) row.SubItems[1].Text = args[argComputer];
            row.SubItems[2].Text = (curQ + 1).ToString();
            row.SubItems[3].Text = TimeSpan.FromSeconds(examTime).ToString(@"h\:mm\:ss");
            row.SubItems[4].Text = finished ? ClientShell.getLanguagePhrase("Yes") : ClientShell.getLanguagePhrase("No");
            if (mark >= 0) row.SubItems[5].Text = mark.ToString();
            if (_infoLabel != null)
                _infoLabel.Text = string.Format("{0}: {1}", ClientShell.getLanguagePhrase("Exam in Progress."), user);
        }

        /// <summary>Marks the answer against the deployed question; returns the student's total so far, -1 when it can't be marked.</summary>
        private int MarkAnswer(string user, string randomOrder, int questionPos, string ansXML)
        {
            if (_massStore == null || string.IsNullOrEmpty(ansXML)) return -1;
            ExamDetail exam = _massStore.getExam(_examID);
            if (exam == null || questionPos < 0 || questionPos >= exam.GetNumberOfQuestions()) return -1;
            List<int> order = SerializeHelper.getIntListFromDelimitedString(randomOrder);
            int index = order != null && order.Count > questionPos ? order[questionPos] : questionPos;
            Question stored = exam.GetQuestionByIndexInThisExam(index);
            if (stored == null) return -1;
            var copy = new Question(0, stored.answerDetail.massStore);
            SerializeHelper.populateFromXML(SerializeHelper.generateXMLStr(stored), copy);
            try
            {
                AnswerUtils.populateFromStudentXML(ansXML, copy);
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.client.feedback", LogLevel.Debug, "answer of {0} unreadable: {1}", user, ex.Message);
                return -1;
            }
            Dictionary<int, int> userMarks;
            if (!marks.TryGetValue(user, out userMarks)) marks[user] = userMarks = new Dictionary<int, int>();
            userMarks[index] = copy.answerDetail.mark();
            int total = 0;
            foreach (int m in userMarks.Values) if (m > 0) total += m;
            return total;
        }

        /// <summary>The mark received for a student so far (-1 when none).</summary>
        public int GetMark(string user)
        {
            Dictionary<int, int> userMarks;
            if (!marks.TryGetValue(user, out userMarks)) return -1;
            int total = 0;
            foreach (int m in userMarks.Values) if (m > 0) total += m;
            return total;
        }

        private void btnEndExam_Click(object sender, EventArgs e)
        {
            examInProgress = false;
            if (EndExam != null) EndExam(this, EventArgs.Empty);
        }

        public void shutdown()
        {
            examInProgress = false;
            lvStudents.Items.Clear();
            marks.Clear();
        }
    }
}
