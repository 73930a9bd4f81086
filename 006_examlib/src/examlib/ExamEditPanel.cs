/*
 * Edits one exam's settings in place and writes each change straight back with updateMeInStore, so
 * there is no separate save step. The constructor loads the controls from the exam and only then
 * wires the change handlers, so loading values causes no store writes. Timing switches between an
 * unlimited and a limited state kept in TimingState, and PrevTimeAllowed lets a limit come back
 * after it was turned off. The Save button only raises evFinish, and only when the title is not
 * empty.
 */
using examlib.UserControls;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using examdata;
using examdata.client.examProperties;
using ClientExam;
using stores;
using TaltetraCommon;

namespace examlib
{
	public partial class ExamEditPanel : UserControl
	{
		static string[] truetypesize = { "14", "16", "18", "20", "22", "24", "26", "28", "36", "48", "72" };

		/// <summary>
		/// Raised only by btnFinish_Click when the title has text; what happens next is left to the
		/// subscriber.
		/// </summary>
		public event EventHandler evFinish;
		private ExamDetail _exam;

		private IExamMassStore _massStore;
		internal Dictionary<uint, string> schemes = new Dictionary<uint, string>();

		public ExamEditPanel(ExamDetail exam, IExamMassStore massStore)
		{
			this._massStore = massStore;
			this._exam = exam;

			InitializeComponent();

			this.DoubleBuffered = true;					//Turn on Double Buffering to reduce flickering during transition animation.
			IntPtr handle = this.Handle;				//Pre-Creating handle for this control in order for smooth transition

			// The grading controls stay in Controls, hidden and disabled as the designer left
			// them; only these fields are cleared, so no code here may use them after this point.
			lblGradingScheme = null;
			comboGradeScheme = null;
			btnEditGrade = null;
			btnNewGrade = null;


			#region Localization
			btnFinish.Text = ClientShell.getLanguagePhrase("Save");
			btnFinish.Tooltip = ClientShell.getLanguagePhrase("Click to Save this Edit and go back to the Previous Screen");
			// This fires the designer-wired tbExamTitle_TextChanged but not textBox1_TextChanged,
			// which is only attached further down, so loading the name does not write to the
			// store.
			tbExamTitle.Text = _exam.Name;
			labTimeAllowed.Text = ClientShell.getLanguagePhrase("Time Allowed For Exam");
			numTimeAllowed.Text = string.Empty;
			chkAllowedBack.Text = ClientShell.getLanguagePhrase("Allow Students to go back to previous question(s)");
			chkIsMarkLater.Text = ClientShell.getLanguagePhrase("Turn Auto-Marking Off and Mark Manually after the exam.");
			chkRandomOrder.Text = ClientShell.getLanguagePhrase("Randomise the order of questions for each student at the start of the exam");
			btnTiming.Text = ClientShell.getLanguagePhrase("Unlimited Time");
			labExamTitle.Text = ClientShell.getLanguagePhrase("Exam Title");
			lblTeachUserName.Text = ClientShell.getLanguagePhrase("Created By") + ":" + exam.TeacherUserName;
			#endregion


			chkAllowedBack.Checked = _exam.IsAllowedToGoBack;
			chkIsMarkLater.Checked = _exam.IsMarkLater;
			chkRandomOrder.Checked = (_exam.QuestionOrder == ExamDetail.Order.Random);
			// This passes the exam's own value, so the store write inside setupTimingButtons is
			// skipped on load.
			setupTimingButtons(exam.TimeAllowed);


			#region Event wireup
			tbExamTitle.TextChanged += new System.EventHandler(textBox1_TextChanged);
			chkAllowedBack.CheckedChanged += new System.EventHandler(chkAllowedBack_CheckedChanged);
			chkIsMarkLater.CheckedChanged += new System.EventHandler(chkIsMarkLater_CheckedChanged);
			chkRandomOrder.CheckedChanged += new System.EventHandler(chkRandomOrder_CheckedChanged);
			btnTiming.Click += new System.EventHandler(btnTiming_Click);
			btnFinish.Click += new System.EventHandler(btnFinish_Click);
			this.numTimeAllowed.ValueChanged += new System.EventHandler(this.numTimeAllowed_ValueChanged);
			#endregion
		}


		#region Events
		void textBox1_TextChanged(object sender, EventArgs e)
		{
			if (this._exam != null)
			{
				_exam.Name = tbExamTitle.Text;
				_exam.updateMeInStore();
			}
		}
		void chkAllowedBack_CheckedChanged(object sender, EventArgs e)
		{
			_exam.IsAllowedToGoBack = chkAllowedBack.Checked;
			_exam.updateMeInStore();
		}
		void chkIsMarkLater_CheckedChanged(object sender, EventArgs e)
		{
			_exam.IsMarkLater = chkIsMarkLater.Checked;
			_exam.updateMeInStore();
		}
		void chkRandomOrder_CheckedChanged(object sender, EventArgs e)
		{
			_exam.QuestionOrder = chkRandomOrder.Checked ? ExamDetail.Order.Random : ExamDetail.Order.Straight;
			_exam.updateMeInStore();
		}

		enum State { UNLIMIT, TIME }
		/// <summary>
		/// Set only by setupTimingButtons, and it matches the text shown on btnTiming.
		/// </summary>
		State TimingState;
		/// <summary>
		/// The limit restored when switching back from unlimited; it stays 90 if the exam never had
		/// a positive limit.
		/// </summary>
		int PrevTimeAllowed = 90;

		/// <summary>
		/// A value equal to StaticValues.TIMING_UNLIMITED_RECORD selects unlimited; any other value
		/// is a limit shown in numTimeAllowed, which is enabled only in that case. The exam is
		/// written to the store only when the value really changed.
		/// </summary>
		private void setupTimingButtons(int TimeAllowed)
		{
			this.numTimeAllowed.Enabled = false;
			if (TimeAllowed == StaticValues.TIMING_UNLIMITED_RECORD)
			{
				TimingState = State.UNLIMIT;
				btnTiming.Text = ClientShell.getLanguagePhrase("Unlimited Time");
			}
			else
			{
				TimingState = State.TIME;
				btnTiming.Text = ClientShell.getLanguagePhrase("Time Limit");

				numTimeAllowed.Value = TimeAllowed;
				this.numTimeAllowed.Enabled = true;
			}

			if (_exam.TimeAllowed != TimeAllowed)
			{
				_exam.TimeAllowed = TimeAllowed;
				_exam.updateMeInStore();
			}
		}

		private void btnTiming_Click(object sender, EventArgs e)
		{
			//we want to keep hold of any changes we make to the time
			if (this._exam.TimeAllowed > 0)
				PrevTimeAllowed = this._exam.TimeAllowed;

			// A limit of 60 is saved into PrevTimeAllowed before it is switched off. The -1 stored
			// while unlimited is not positive and never overwrites it, so the next click restores
			// 60.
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

		private void numTimeAllowed_ValueChanged(object sender, EventArgs e)
		{
			var timeUpDown = sender as UserControls.TimeBox;
			if (timeUpDown != null)
			{
				int examDuration = (int)timeUpDown.Value;
				// If the new length is below the sum of the question times, the user is asked. For
				// example, with a length of 30 and questions totalling 45, Yes raises both the
				// exam and the box to 45, and No keeps 30.
				int totalQuestionTimes = ExamDetail.getTotalQuestionTimesForExam(this._exam);

				if (examDuration < totalQuestionTimes) //if the total time is less than the sum of question times
				{
					DialogResult result = MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("The total time for all questions in the exam is more than what has been allocated for the exam length. Would you like to set the exam length to the total time of all questions?"), ClientShell.getLanguagePhrase("Timing Error"), MessageBoxButtons.YesNo);
					if (result == DialogResult.Yes)
					{
						this._exam.TimeAllowed = totalQuestionTimes;
						timeUpDown.Value = totalQuestionTimes;
					}
					else
						this._exam.TimeAllowed = examDuration;
				}
				else
					this._exam.TimeAllowed = examDuration;


				// Reached on every branch, so each value change causes exactly one store write.
				_exam.updateMeInStore();
			}
		}

		private void btnFinish_Click(object sender, EventArgs e)
		{
			// An empty title turns the box red and blocks evFinish; tbExamTitle_TextChanged clears
			// the red once text is typed again.
			if (String.IsNullOrEmpty(tbExamTitle.Text))
				tbExamTitle.BackColor = Color.FromArgb(255, 80, 80);
			else
				if (evFinish != null)
					evFinish(this, new EventArgs());
		}



		#endregion


		//Restores the normal background colour of the title box once it has text again.
		private void tbExamTitle_TextChanged(object sender, EventArgs e)
		{
			if (tbExamTitle.TextLength > 0)
			{
				tbExamTitle.BackColor = Color.FromKnownColor(KnownColor.Window);
			}
		}
	}
}
