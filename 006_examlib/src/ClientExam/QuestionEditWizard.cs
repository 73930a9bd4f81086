/*
 * Hosts the editor for one question of an exam as a short wizard. Stage -1 edits the question
 * text, and stages 0 to n-1 edit each answer panel returned by the question-and-answer control.
 * The constructor loads the question on a thread-pool thread. Display then moves back to the UI
 * thread, builds the preview control, wires the panels' events and enters the question stage. Next
 * and Previous call setStage, which swaps the panel hosted in pnlEdit, and a change to a
 * question's time can raise the exam's total time in the background.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using ClientExam.Properties;
using clientstores;
using examdata.client.examProperties;
using examlib.UserControls;
using utils;

namespace ClientExam
{
    public class QuestionEditWizard : UserControl
    {
        internal ExamDetail _exam;
        internal Question _curQuestion;
        private LabelX _infoLabel;
        private int _questID;
        private QuestionAndAnswerControl QACtrl;
        /// <summary>
        /// Sentinel stage for the question-text editor; answer panels use stages from 0 upward as
        /// indexes into ansEditPanels.
        /// </summary>
        private const int stageQuestion = -1;
        private QuestionEditPanel QEditPanel;
        private QuestionWizard.SuperEditPanel[] ansEditPanels;
        private IContainer components;
        private PanelEx pnlBottom;
        private PanelEx pnlSaveAndPreview;
        private ButtonX btnPreview;
        private ButtonX btnSaveAndExit;
        private PanelEx pnlEdit;
        private ButtonX btnPrev;
        private ButtonX btnNext;
        private string oldTitle = string.Empty;
        private int curStage = stageQuestion;

        public QuestionEditWizard(ExamDetail exam, int QuestIdInExam, LabelX InfoLabel)
        {
            _exam = exam;
            _questID = QuestIdInExam;
            _infoLabel = InfoLabel;
            InitializeComponent();
            // Reading Handle forces the window handle to exist, so InvokeRequired and BeginInvoke
            // in Display behave correctly when called from the thread-pool load.
            var temp = Handle;
            btnNext.Text = "";
            btnPrev.Text = "";
            btnPreview.Text = ClientShell.getLanguagePhrase("Preview");
            btnPreview.Tooltip = ClientShell.getLanguagePhrase("Click to Preview This Question and Answer as the User Would See it");
            btnSaveAndExit.Text = ClientShell.getLanguagePhrase("Save");
            btnSaveAndExit.Tooltip = ClientShell.getLanguagePhrase("Click to Save this Edit and go back to the Previous Screen");
            btnPreview.MouseUp += btnPreview_MouseUp;
            btnSaveAndExit.MouseUp += btnSaveAndExit_MouseUp;
            btnNext.MouseUp += btnNext_MouseUp;
            btnPrev.MouseUp += btnPrev_MouseUp;

            // Loading runs off the UI thread; Display marshals back before touching any control.
            ThreadPool.QueueUserWorkItem(ThreadedLoadQuestion, new object());
            VisibleChanged += QuestionEditWizard_VisibleChanged;
        }

        private void QuestionEditWizard_VisibleChanged(object sender, EventArgs e)
        {
            // When shown, the answer type is appended to the owning form's title; when hidden, the
            // saved title is restored once and then cleared, so later hides leave the title alone.
            if (Visible && _curQuestion != null)
            {
                var temp = FindForm();
                oldTitle = temp.Text;
                temp.Text = temp.Text + "    -    " + ClientShell.getLanguagePhrase(ClientExamMassStore.getUIStringForType(_curQuestion.answerDetail));
            }
            else if (!string.IsNullOrEmpty(oldTitle))
            {
                FindForm().Text = oldTitle;
                oldTitle = null;
            }
        }

        /// <summary>
        /// Handlers are removed before each panel is disposed so the panels no longer reach back
        /// into this control; the owner must call this because Dispose below only releases
        /// components.
        /// </summary>
        public void ControlShutDown()
        {
            if (ansEditPanels != null)
            {
                foreach (var temp in ansEditPanels)
                {
                    if (temp != null)
                    {
                        temp.ReDisplayEntireQuestion -= ansCtrl_ReDisplayEntireQuestion;
                        temp.setInfoLabelText -= setInfoLabelText;
                        temp.Dispose();
                    }
                }
                ansEditPanels = null;
            }

            if (QEditPanel != null)
            {
                QEditPanel.reDisplayQuestion -= QEditPanel_reDisplayQuestion;
                QEditPanel.QuestTimeChanged -= QEditPanel_QuestTimeChanged;
                QEditPanel.setInfoLabelText -= setInfoLabelText;
                QEditPanel.Dispose();
                QEditPanel = null;
            }

            // QACtrl is still null if the background load has not reached Display yet.
            QACtrl?.ControlShutDown();
        }

        private void ThreadedLoadQuestion(object obj)
        {
            // Runs on a thread-pool thread, so only the fetch happens here and all UI work is left
            // to Display.
            _curQuestion = _exam.GetQuestionByIndexInThisExam(_questID);
            Display();
        }

        private delegate void delDisplay();

        private void Display()
        {
            if (InvokeRequired)
            {
                // BeginInvoke posts the call to the UI thread without blocking the worker thread.
                BeginInvoke((delDisplay)Display);
                return;
            }

            QACtrl = new QuestionAndAnswerControl(true)
            {
                Dock = DockStyle.Fill
            };
            Controls.Add(QACtrl);
            QACtrl.BringToFront();
            QACtrl.QuestionToDisplay = _curQuestion;
            QEditPanel = new QuestionEditPanel(_curQuestion);
            QEditPanel.reDisplayQuestion += QEditPanel_reDisplayQuestion;
            QEditPanel.QuestTimeChanged += QEditPanel_QuestTimeChanged;
            QEditPanel.setInfoLabelText += setInfoLabelText;
            ansEditPanels = QACtrl.GetEditPanels();
            // With no answer panels the wizard has only the question stage, so Next is disabled.
            if (ansEditPanels == null)
            {
                btnNext.Enabled = false;
            }
            else
            {
                foreach (var temp in ansEditPanels)
                {
                    temp.ReDisplayEntireQuestion += ansCtrl_ReDisplayEntireQuestion;
                    temp.setInfoLabelText += setInfoLabelText;
                }
            }
            setStage(stageQuestion);


            Show();
        }

        private void QEditPanel_QuestTimeChanged(object sender, EventArgs e)
        {
            ThreadPool.QueueUserWorkItem(ThreadedRecalcExamTime, new object());
        }

        private void QEditPanel_reDisplayQuestion(object sender, EventArgs e)
        {
            QACtrl.questionControl.Display();
        }

        private void setInfoLabelText(object text, EventArgs e)
        {
            // The sender slot carries the text; null, non-string or empty values leave the label
            // unchanged.
            if (text is string && !string.IsNullOrEmpty((string)text))
            {
                _infoLabel.Text = (string)text;
            }
        }

        private void ansCtrl_ReDisplayEntireQuestion(object sender, EventArgs e)
        {
            if (InvokeRequired)
            {
                // The same sender and arguments are re-posted to the UI thread before the preview
                // is redrawn.
                BeginInvoke(new invokeDel(ansCtrl_ReDisplayEntireQuestion), new[] { sender, e });
                return;
            }
            QACtrl.questionControl.Display();
            QACtrl.AnswerDisplay();
        }

        private void btnNext_MouseUp(object sender, MouseEventArgs e)
        {
            // From the question stage (-1), Next moves to stage 0, the first answer panel.
            setStage(curStage + 1);
        }

        private void btnPrev_MouseUp(object sender, MouseEventArgs e)
        {
            setStage(curStage - 1);
        }

        public event EventHandler SaveAndExitEvent;

        private void btnSaveAndExit_MouseUp(object sender, MouseEventArgs e)
        {
            // Nothing is raised until the question has loaded; the owner handles the actual save.
            if (SaveAndExitEvent != null && _curQuestion != null)
            {
                SaveAndExitEvent(this, EventArgs.Empty);
            }
        }

        private void btnPreview_MouseUp(object sender, MouseEventArgs arg)
        {
            if (_curQuestion == null) return;
            // The preview gets a separate Question filled from an XML serialization of the current
            // one, so the dialog never receives _curQuestion itself.
            Question tempQuest = new Question(0u, _curQuestion.answerDetail.massStore);
            SerializeHelper.populateFromXML(SerializeHelper.generateXMLStr(_curQuestion), tempQuest);
            var curDialog = new QuestionPreviewAndMark(tempQuest, QuestionPreviewAndMark.Type.preview)
            {
                WindowState = FormWindowState.Maximized
            };
            // Modal, so the dialog can be disposed as soon as it closes.
            curDialog.ShowDialog(this);
            curDialog.Dispose();
            tempQuest = null;
        }

        /// <summary>
        /// Moves to a stage and relabels the buttons after its neighbours. Example with three
        /// answer panels: at stage 1, Previous shows panel 0's blurb and Next shows panel 2's; at
        /// stage 2 Next is hidden; at stage 0 Previous reads "Question"; at -1 Previous is hidden.
        /// </summary>
        public void setStage(int stage)
        {
            // Keeps curStage within -1 and the last panel index before it is compared and
            // overwritten below.
            if (curStage < stageQuestion) curStage = stageQuestion;

            if (ansEditPanels == null)
            {
                curStage = stageQuestion;
                btnNext.Visible = false;
            }
            else
            {
                btnNext.Visible = true;
                // Default Next label points at the first answer panel, which is where the question
                // stage leads; answer stages overwrite it further down.
                btnNext.Text = ansEditPanels[0].blurb();
                btnNext.Tooltip = ClientShell.getLanguagePhrase("Click to go to") + " " + ansEditPanels[0].ToolTipBlurb();
                if (curStage > ansEditPanels.Length - 1) curStage = ansEditPanels.Length - 1;
            }

            btnPrev.Visible = true;

            if (QEditPanel != null) QEditPanel.Visible = false;
            if (ansEditPanels != null)
            {
                foreach (var temp in ansEditPanels)
                {
                    temp.Visible = false;
                }
            }

            // Clearing only detaches the previous panel; it stays referenced in QEditPanel or
            // ansEditPanels for reuse and is disposed in ControlShutDown.
            pnlEdit.Controls.Clear();

            if (stage == stageQuestion)
            {
                QACtrl.showOnlyQuestion();
                pnlEdit.Controls.Add(QEditPanel);
                QEditPanel.Show();
                btnPrev.Visible = false;
            }
            else
            {
                QACtrl.showOnlyAnswer();
                var tooltipstart = ClientShell.getLanguagePhrase("Click to go to") + " ";
                // Guards the index so an out-of-range or missing panel leaves pnlEdit empty
                // instead of throwing.
                if (ansEditPanels != null && ansEditPanels.Length > stage && ansEditPanels[stage] != null)
                {
                    ansEditPanels[stage].Dock = DockStyle.Fill;
                    pnlEdit.Controls.Add(ansEditPanels[stage]);
                    ansEditPanels[stage].Show();
                    if (stage == 0)
                    {
                        btnPrev.Text = ClientShell.getLanguagePhrase("Question");
                        btnPrev.Tooltip = tooltipstart + ClientShell.getLanguagePhrase("question text");
                    }
                    else
                    {
                        btnPrev.Text = ansEditPanels[stage - 1].blurb();
                        btnPrev.Tooltip = tooltipstart + ansEditPanels[stage - 1].ToolTipBlurb();
                    }
                }

                // The last answer panel has no next stage.
                if (stage == ansEditPanels.Length - 1)
                {
                    btnNext.Visible = false;
                }
                else
                {
                    btnNext.Text = ansEditPanels[stage + 1].blurb();
                    btnNext.Tooltip = tooltipstart + ansEditPanels[stage + 1].ToolTipBlurb();
                }
            }
            curStage = stage;
        }

        //called by other threads
        private void ThreadedRecalcExamTime(object obj)
        {
            // Only raises the exam time, never lowers it. Example: allowed 30 with questions
            // totalling 45 becomes 45 and the user is told; a total of 20 leaves 30 as it is.
            // Unlimited exams are skipped.
            int examTime = _exam.TimeAllowed;
            if (examTime != examdata.StaticValues.TIMING_UNLIMITED_RECORD)
            {
                int timeForQuests = ExamDetail.getTotalQuestionTimesForExam(_exam);
                if (examTime < timeForQuests)
                {
                    _exam.TimeAllowed = timeForQuests;
                    TellUserExamtimeUpdated();
                }
            }
        }

        private delegate void delEmpty();

        private void TellUserExamtimeUpdated()
        {
            if (InvokeRequired)
            {
                // Invoke, unlike BeginInvoke, blocks the worker thread until the message box is
                // closed.
                Invoke(new delEmpty(TellUserExamtimeUpdated));
                return;
            }
            MessageBoxEx.Show(this, ClientShell.getLanguagePhrase(
                "This increases the total time for all timed questions, so we have increased the total exam time to match."),
                ClientShell.getLanguagePhrase("Time Allowed For Exam"), MessageBoxButtons.OK);
        }

        private delegate void invokeDel(object sender, EventArgs e);

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout: a 109-pixel bottom strip with the edit area filling its left side and a
        /// 246-pixel button column docked right; the area above is left for QACtrl, which Display
        /// docks to fill.
        /// </summary>
        private void InitializeComponent()
        {
            pnlBottom = new PanelEx();
            pnlEdit = new PanelEx();
            pnlSaveAndPreview = new PanelEx();
            btnSaveAndExit = new ButtonX();
            btnPrev = new ButtonX();
            btnNext = new ButtonX();
            btnPreview = new ButtonX();
            pnlBottom.SuspendLayout();
            pnlSaveAndPreview.SuspendLayout();
            SuspendLayout();
            // 
            // pnlBottom
            // 
            pnlBottom.Controls.Add(pnlEdit);
            pnlBottom.Controls.Add(pnlSaveAndPreview);
            pnlBottom.Dock = DockStyle.Bottom;
            pnlBottom.Location = new Point(0, 502);
            pnlBottom.Name = "pnlBottom";
            pnlBottom.Size = new Size(1079, 109);
            pnlBottom.TabIndex = 3;
            // 
            // pnlEdit
            // 
            pnlEdit.Dock = DockStyle.Fill;
            pnlEdit.Location = new Point(0, 0);
            pnlEdit.Margin = new Padding(0);
            pnlEdit.Name = "pnlEdit";
            pnlEdit.Size = new Size(833, 109);
            pnlEdit.TabIndex = 1;
            // 
            // pnlSaveAndPreview
            // 
            pnlSaveAndPreview.Controls.Add(btnSaveAndExit);
            pnlSaveAndPreview.Controls.Add(btnPrev);
            pnlSaveAndPreview.Controls.Add(btnNext);
            pnlSaveAndPreview.Controls.Add(btnPreview);
            pnlSaveAndPreview.Dock = DockStyle.Right;
            pnlSaveAndPreview.Location = new Point(833, 0);
            pnlSaveAndPreview.Margin = new Padding(0);
            pnlSaveAndPreview.Name = "pnlSaveAndPreview";
            pnlSaveAndPreview.Size = new Size(246, 109);
            pnlSaveAndPreview.TabIndex = 0;
            // 
            // btnSaveAndExit
            // 
            btnSaveAndExit.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            btnSaveAndExit.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnSaveAndExit.ColorTable = eButtonColor.Blue;
            btnSaveAndExit.Location = new Point(126, 75);
            btnSaveAndExit.Name = "btnSaveAndExit";
            btnSaveAndExit.Size = new Size(116, 30);
            btnSaveAndExit.Style = eDotNetBarStyle.StyleManagerControlled;
            btnSaveAndExit.TabIndex = 0;
            btnSaveAndExit.Text = "Save";
            // 
            // btnPrev
            // 
            btnPrev.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            btnPrev.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnPrev.ColorTable = eButtonColor.Blue;
            btnPrev.Image = Resources.previous;
            btnPrev.ImageFixedSize = new Size(26, 26);
            btnPrev.ImagePosition = eImagePosition.Top;
            btnPrev.Location = new Point(5, 5);
            btnPrev.Name = "btnPrev";
            btnPrev.Size = new Size(116, 65);
            btnPrev.Style = eDotNetBarStyle.StyleManagerControlled;
            btnPrev.TabIndex = 3;
            btnPrev.Text = "Previous";
            // 
            // btnNext
            // 
            btnNext.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            btnNext.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnNext.ColorTable = eButtonColor.Blue;
            btnNext.Image = Resources.next;
            btnNext.ImageFixedSize = new Size(26, 26);
            btnNext.ImagePosition = eImagePosition.Top;
            btnNext.Location = new Point(126, 5);
            btnNext.Name = "btnNext";
            btnNext.Size = new Size(116, 65);
            btnNext.Style = eDotNetBarStyle.StyleManagerControlled;
            btnNext.TabIndex = 2;
            btnNext.Text = "image d'arriere-plan";
            // 
            // btnPreview
            // 
            btnPreview.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            btnPreview.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnPreview.ColorTable = eButtonColor.Blue;
            btnPreview.Location = new Point(5, 75);
            btnPreview.Name = "btnPreview";
            btnPreview.Size = new Size(116, 30);
            btnPreview.Style = eDotNetBarStyle.StyleManagerControlled;
            btnPreview.TabIndex = 1;
            btnPreview.Text = "Preview";
            // 
            // QuestionEditWizard
            // 
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            Controls.Add(pnlBottom);
            Name = "QuestionEditWizard";
            Size = new Size(1079, 611);
            pnlBottom.ResumeLayout(false);
            pnlSaveAndPreview.ResumeLayout(false);
            ResumeLayout(false);
        }
    }
}
