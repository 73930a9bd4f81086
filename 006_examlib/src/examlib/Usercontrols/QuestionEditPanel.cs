/*
 * Provides the editing panel for one question's time limit and attachments, writing each change
 * straight back to the Question it was built with. The constructor fills the timing controls from
 * answerDetail.TimeAllowed and shows the attachment controls only for some answer types. The
 * timing button and the time box both funnel through setupTimingDisplay, and each change that the
 * user makes saves the question and raises QuestTimeChanged so the containing panel can re-arrange
 * itself. Becoming visible pushes help text through setInfoLabelText and asks for a redisplay
 * through reDisplayQuestion.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using TaltetraCommon.Consts;
using ClientExam;
using examdata.client.examProperties;

namespace examlib.UserControls
{
    /// <summary>
    /// Panel for editing a Question
    /// </summary>
    public class QuestionEditPanel : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// UNLIMIT means the time box is disabled and the button offers a switch to a time limit;
        /// TIME means the time box is enabled.
        /// </summary>
        private enum State { UNLIMIT, TIME }
  
        /// <summary>
        /// Set while code assigns tcTimeAllowed.Value, so the ValueChanged handler can tell that
        /// change apart from user input.
        /// </summary>
        private bool bUpdating = false;
     
        private Question _quest = null;

        public QuestionEditPanel(Question quest)
        {
            _quest = quest;
            InitializeComponent();
			this.DoubleBuffered = true;
            tcTimeAllowed.Maximum = examdata.StaticValues.MaxSecsPerQuestion;
            btnTiming.Text = ClientShell.getLanguagePhrase("Unlimited Time");
            lblTime.Text = ClientShell.getLanguagePhrase("Time Limit");
            btnTiming.Left = lblTime.Right + 8;
            tcTimeAllowed.Left = btnTiming.Right + 8;
            btnAttach.Text = ClientShell.getLanguagePhrase("Add Attachment");
            btnAttach.Tooltip = ClientShell.getLanguagePhrase("Click to add an attachment to this question (e.g. Video or Audio)");
            lblAttachDesc.Text = ClientShell.getLanguagePhrase("Attach a file to the answer. (e.g. Video or Audio)");
            // Must run after InitializeComponent, because it writes to tcTimeAllowed and
            // btnTiming.
            setupTimingDisplay(_quest.answerDetail.TimeAllowed);

            // Answer types not named below keep the visibility that InitializeComponent gives the
            // attachment controls.
            switch (Question.getNameFromAnswer(_quest.answerDetail))
            {
                case "DropDown":
                case "Attach":
                case "Essay":
                case "MultiChoice":
                case "OrderRank":
                    btnAttach.Visible = true;
                    lblAttachDesc.Visible = true;
                    break;
                case "DragDrop":
                case "Match":
                case "ColourPic":
                case "HotSpot":
                    btnAttach.Visible = false;
                    lblAttachDesc.Visible = false;
                    break;
            }

            this.VisibleChanged += QuestionEditPanel_VisibleChanged;
        }

        void QuestionEditPanel_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                // The message text is passed as the sender argument, not in the EventArgs, so
                // handlers must read it from sender.
                if (this.setInfoLabelText != null)
                {
                    string strMessage = ClientShell.getLanguagePhrase("Type in your Question, and set any Time Limit (Optional)");

                    if (btnAttach.Visible)
                    {
                        strMessage = string.Format("{0}\n{1}", ClientShell.getLanguagePhrase("Type in your Question, and set any Time Limit (Optional)"), ClientShell.getLanguagePhrase("Add any attachments you want as part of the question"));
                    }

                    this.setInfoLabelText(strMessage, EventArgs.Empty); 
                }
                if (this.reDisplayQuestion != null)
                {
                    reDisplayQuestion(this,EventArgs.Empty);
                }
            }
        }

        public event EventHandler setInfoLabelText = null;
        public event EventHandler QuestTimeChanged = null;
        
        private void tcTimeAllowed_ValueChanged(object sender, System.EventArgs e)
        {
            // Skips programmatic updates from setupTimingDisplay; without this check, loading the
            // panel would save the question and raise QuestTimeChanged.
            if (!bUpdating)
            {
                TimeBox tc = sender as TimeBox;
                if (tc != null)
                {
                    _quest.answerDetail.TimeAllowed = (int)tc.Value;
                    _quest.updateMeInStore();
                    if (this.QuestTimeChanged != null)
                    {
                        // Tell our containing QuestionAndAnswer Panel that the Timing has changed, so that it can re-arrange things based on the new timing
                        QuestTimeChanged(this, EventArgs.Empty);
                    }
                }
            }
        }

        private void btnTiming_Click(object sender, System.EventArgs e)
        {
            // Remembers the last positive limit before toggling, so switching back restores it.
            // For example, with 120 in TIME state, a click stores 120 and writes -1; a later click
            // in UNLIMIT state writes 120 back.
            if (_quest.answerDetail.TimeAllowed > 0)
                PrevTimeAllowed = _quest.answerDetail.TimeAllowed;
            switch (TimingState)
            {
                case State.UNLIMIT:
                    setupTimingButtons(PrevTimeAllowed);
                    break;
                case State.TIME:
                    setupTimingButtons(-1);
                    break;
            }
        }

        /// <summary>
        /// Applies a new limit to the display and the store, then notifies listeners;
        /// btnTiming_Click is its only caller.
        /// </summary>
        private void setupTimingButtons(int TimeAllowed)
        {
            setupTimingDisplay(TimeAllowed);
            _quest.answerDetail.TimeAllowed = TimeAllowed;
            _quest.answerDetail.updateMeInStore();
            if (this.QuestTimeChanged != null)
            {
                // Tell our containing QuestionAndAnswer Panel that the Timing has changed, so that it can re-arrange things based on the new timing
                QuestTimeChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Setup the buttons depending on whether unlimited time has been selected
        /// </summary>
        private void setupTimingDisplay(int TimeAllowed)
        {
            // Any other value counts as a time limit, including zero or negatives.
            if (TimeAllowed == examdata.StaticValues.TIMING_UNLIMITED_RECORD)
            {
                TimingState = State.UNLIMIT;
                btnTiming.Text = ClientShell.getLanguagePhrase("Unlimited Time"); 
                tcTimeAllowed.Enabled = false;
            }
            else
            {
                TimingState = State.TIME;
                btnTiming.Text = ClientShell.getLanguagePhrase("Time Limit");             
                bUpdating = true;
                // A non-positive limit shows PrevTimeAllowed instead; for example, 0 shows 90 if
                // no earlier limit was kept.
                tcTimeAllowed.Value = TimeAllowed > 0 ? TimeAllowed : PrevTimeAllowed;
                bUpdating = false;
                tcTimeAllowed.Enabled = true;
            }
        }

        public event EventHandler reDisplayQuestion = null;

        private void btnAttach_Click(object sender, EventArgs e)
        {
            // Avoid overpopulating a question with attachments, so we set a limit of 70 per question       
            if(_quest.questionDetail.getNumOfAttachments() < 70)
            {        
                EditAttachSelectDialog AttachSelectionDialog = new EditAttachSelectDialog(this,_quest.answerDetail.massStore,AttachmentType.IMAGE);
                // Reading Handle forces the dialog's window to be created before ShowDialog.
                IntPtr Handle = AttachSelectionDialog.Handle;
                if (AttachSelectionDialog.ShowDialog(this) == DialogResult.OK)
                {
                    // addAttachment returns false when the file is already attached; the question
                    // is still redisplayed and saved afterwards.
                    if (!_quest.questionDetail.addAttachment(AttachSelectionDialog.FileID))
                        MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("The Selected Attachment Is already attached to this Question."), ClientShell.getLanguagePhrase("Duplicate"));

                    if (reDisplayQuestion != null)
                        reDisplayQuestion(this, EventArgs.Empty);
                    _quest.updateMeInStore();
                }
            }
            else
            {
                MessageBox.Show(this, ClientShell.getLanguagePhrase( "You have reached the maximum amount of items allowed."),  ClientShell.getLanguagePhrase("Maximum Items Reached"));
            }
        }

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

        private void InitializeComponent()
        {
          System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(QuestionEditPanel));
          this.btnTiming = new DevComponents.DotNetBar.ButtonX();
          this.lblTime = new System.Windows.Forms.Label();
          this.btnAttach = new DevComponents.DotNetBar.ButtonX();
          this.tcTimeAllowed = new TimeBox();
          this.lblAttachDesc = new DevComponents.DotNetBar.LabelX();
          this.SuspendLayout();
          // 
          // btnTiming
          // 
          this.btnTiming.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
          this.btnTiming.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb;
          resources.ApplyResources(this.btnTiming, "btnTiming");
          this.btnTiming.Name = "btnTiming";
          this.btnTiming.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
          this.btnTiming.Click += new System.EventHandler(this.btnTiming_Click);
          // 
          // lblTime
          // 
          resources.ApplyResources(this.lblTime, "lblTime");
          this.lblTime.Name = "lblTime";
          // 
          // btnAttach
          // 
          this.btnAttach.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
          this.btnAttach.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb;
          this.btnAttach.Image = global::ClientExam.Properties.Resources.attachment;
          resources.ApplyResources(this.btnAttach, "btnAttach");
          this.btnAttach.Name = "btnAttach";
          this.btnAttach.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
          this.btnAttach.Click += new System.EventHandler(this.btnAttach_Click);
          // 
          // tcTimeAllowed
          // 
          resources.ApplyResources(this.tcTimeAllowed, "tcTimeAllowed");
          this.tcTimeAllowed.Name = "tcTimeAllowed";
          this.tcTimeAllowed.Value = ((long)(0));
          this.tcTimeAllowed.ValueChanged += new System.EventHandler(this.tcTimeAllowed_ValueChanged);
          // 
          // lblAttachDesc
          // 
          resources.ApplyResources(this.lblAttachDesc, "lblAttachDesc");
          this.lblAttachDesc.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
          this.lblAttachDesc.Name = "lblAttachDesc";
          // 
          // QuestionEditPanel
          // 
          this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
          resources.ApplyResources(this, "$this");
          this.Controls.Add(this.lblAttachDesc);
          this.Controls.Add(this.btnAttach);
          this.Controls.Add(this.btnTiming);
          this.Controls.Add(this.lblTime);
          this.Controls.Add(this.tcTimeAllowed);
          this.Name = "QuestionEditPanel";
          this.ResumeLayout(false);
          this.PerformLayout();
        }

        private System.ComponentModel.IContainer components;
        private TimeBox tcTimeAllowed;
        private DevComponents.DotNetBar.ButtonX btnTiming;
        private System.Windows.Forms.Label lblTime;
        /// <summary>
        /// Reflects whichever branch setupTimingDisplay took last, and picks the action of the next
        /// timing button click.
        /// </summary>
        private State TimingState;
        /// <summary>
        /// Fallback limit used when toggling from unlimited with no positive limit seen yet;
        /// btnTiming_Click updates it.
        /// </summary>
        private int PrevTimeAllowed = 90;
        private DevComponents.DotNetBar.ButtonX btnAttach;
		private DevComponents.DotNetBar.LabelX lblAttachDesc;
	}
}
