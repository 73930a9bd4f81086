using System;
using System.Drawing;
using System.Windows.Forms;
using ClientExam;
using DevComponents.DotNetBar;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using utils;

namespace examlib
{
    /// <summary>
    /// The student's exam window: one question at a time with its answer control, Previous / Next / Finish,
    /// the time left; each move and the finish report the state and the answer through the shell.
    /// </summary>
    public class WindowExamTaker : Office2007Form
    {
        private readonly ExamDetail _exam;
        private readonly ClientShell _shell;
        private QuestionAndAnswerControl qaCtrl;
        private readonly Label lblQuestion;
        private readonly Label lblTime;
        private readonly ButtonX btnPrev;
        private readonly ButtonX btnNext;
        private readonly ButtonX btnFinish;
        private readonly Timer timer;
        private readonly Panel pnlQuestion;
        private int curQuestion = -1;
        private DateTime questionStart;
        private bool stopping;

        public WindowExamTaker(ExamDetail exam, ClientShell shell)
        {
            if (exam == null) throw new ArgumentNullException("exam");
            _exam = exam;
            _shell = shell;
            Text = "Taltetra - " + exam.Name;
            Icon = ClientExam.Properties.Resources.taltetraIcon;
            ClientSize = new Size(900, 640);
            StartPosition = FormStartPosition.CenterScreen;

            var pnlBottom = new Panel { Dock = DockStyle.Bottom, Height = 48, Width = ClientSize.Width, Name = "pnlBottom" };
            lblQuestion = new Label { AutoSize = true, Location = new Point(8, 16), Name = "lblQuestion" };
            lblTime = new Label { AutoSize = true, Location = new Point(160, 16), Name = "lblTime" };
            btnPrev = new ButtonX { Text = ClientShell.getLanguagePhrase("Previous"), Size = new Size(90, 32), Anchor = AnchorStyles.Right | AnchorStyles.Top, Name = "btnPrev", ColorTable = eButtonColor.Blue };
            btnNext = new ButtonX { Text = ClientShell.getLanguagePhrase("Next"), Size = new Size(90, 32), Anchor = AnchorStyles.Right | AnchorStyles.Top, Name = "btnNext", ColorTable = eButtonColor.Blue };
            btnFinish = new ButtonX { Text = ClientShell.getLanguagePhrase("Finish"), Size = new Size(90, 32), Anchor = AnchorStyles.Right | AnchorStyles.Top, Name = "btnFinish", ColorTable = eButtonColor.OrangeWithBackground };
            btnFinish.Location = new Point(ClientSize.Width - 98, 8);
            btnNext.Location = new Point(btnFinish.Left - 98, 8);
            btnPrev.Location = new Point(btnNext.Left - 98, 8);
            btnPrev.Click += (s, e) => ShowQuestion(curQuestion - 1);
            btnNext.Click += (s, e) => ShowQuestion(curQuestion + 1);
            btnFinish.Click += (s, e) => FinishExam();
            pnlBottom.Controls.AddRange(new Control[] { lblQuestion, lblTime, btnPrev, btnNext, btnFinish });
            pnlQuestion = new Panel { Dock = DockStyle.Fill, Name = "pnlQuestion" };
            Controls.Add(pnlQuestion);
            Controls.Add(pnlBottom);

            if (_exam.QuestionOrder == ExamDetail.Order.Random) _exam.RandomizeOrder();
            _exam.startExam();
            timer = new Timer { Interval = 1000 };
            timer.Tick += (s, e) => UpdateTime();
            timer.Start();
            _ = Handle;
            if (_exam.GetNumberOfQuestions() > 0) ShowQuestion(0);
            UpdateTime();
        }

        /// <summary>The question now on screen (null before the first).</summary>
        public Question CurrentQuestion
        {
            get { return qaCtrl == null ? null : qaCtrl.QuestionToDisplay; }
        }

        public int CurrentQuestionIndex
        {
            get { return curQuestion; }
        }

        private int ExamSecondsTaken
        {
            get { return (int)(DateTime.Now - _exam.StartTime).TotalSeconds; }
        }

        private void UpdateTime()
        {
            int allowed = _exam.TimeAllowed;
            if (allowed > 0)
            {
                int left = Math.Max(0, allowed - ExamSecondsTaken);
                lblTime.Text = ClientShell.getLanguagePhrase("Time Left") + " " + TimeSpan.FromSeconds(left).ToString(@"h\:mm\:ss");
                if (left == 0 && !stopping) FinishExam();
            }
            else
                lblTime.Text = string.Empty;
        }

        private void ShowQuestion(int index)
        {
            int count = _exam.GetNumberOfQuestions();
            if (index < 0 || index >= count || index == curQuestion) return;
            int prev = curQuestion;
            if (prev >= 0) SendState(prev, index, false);
            curQuestion = index;
            questionStart = DateTime.Now;
            if (qaCtrl != null)
            {
                qaCtrl.ControlShutDown();
                pnlQuestion.Controls.Remove(qaCtrl);
                qaCtrl.Dispose();
            }
            qaCtrl = new QuestionAndAnswerControl(false) { Dock = DockStyle.Fill };
            pnlQuestion.Controls.Add(qaCtrl);
            qaCtrl.QuestionToDisplay = _exam.SetQuestion(index);
            lblQuestion.Text = string.Format("{0} {1} / {2}", ClientShell.getLanguagePhrase("Question"), index + 1, count);
            btnPrev.Enabled = index > 0 && _exam.IsAllowedToGoBack;
            btnNext.Enabled = index < count - 1;
        }

        private void SendState(int prevQuestion, int nextQuestion, bool finished)
        {
            Question q = _exam.SetQuestion(prevQuestion);
            int questTime = (int)(DateTime.Now - questionStart).TotalSeconds;
            q.setTimeTaken(q.getTimeTaken() + questTime);
            _exam.setTimeTaken(ExamSecondsTaken);
            if (_shell == null) return;
            _shell.UpdateClientState(_shell.strUserName, _exam.GetID(), _exam.StartTime, ExamSecondsTaken, finished,
                _exam.getRandomOrder(), prevQuestion, nextQuestion, questTime, AnswerUtils.generateXMLStrForStudent(q),
                _shell.strUserName, _shell.strComputerName, string.Empty);
        }

        private void FinishExam()
        {
            if (stopping) return;
            stopping = true;
            timer.Stop();
            _exam.finishExam();
            if (curQuestion >= 0) SendState(curQuestion, curQuestion, true);
            if (qaCtrl != null) qaCtrl.LockAnswer();
            btnPrev.Enabled = btnNext.Enabled = btnFinish.Enabled = false;
            Log.LogMessage("exam.client.taker", LogLevel.Debug, "exam {0} finished", _exam.GetID());
            Close();
        }

        /// <summary>The teacher ended the exam: hand in what is there and close.</summary>
        public void stopExam()
        {
            if (InvokeRequired)
            {
                BeginInvoke(new Action(stopExam));
                return;
            }
            FinishExam();
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            if (!stopping && e.CloseReason == CloseReason.UserClosing)
            {
                if (MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("Do you want to finish the exam?"), Text, MessageBoxButtons.YesNo) != DialogResult.Yes)
                {
                    e.Cancel = true;
                    return;
                }
                FinishExam();
            }
            base.OnFormClosing(e);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) timer.Dispose();
            base.Dispose(disposing);
        }
    }
}
