namespace examlib
{
	partial class ExamEditPanel
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Component Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.tbExamTitle = new System.Windows.Forms.TextBox();
			this.labExamTitle = new DevComponents.DotNetBar.LabelX();
			this.chkAllowedBack = new DevComponents.DotNetBar.Controls.CheckBoxX();
			this.chkIsMarkLater = new DevComponents.DotNetBar.Controls.CheckBoxX();
			this.chkRandomOrder = new DevComponents.DotNetBar.Controls.CheckBoxX();
			this.btnTiming = new DevComponents.DotNetBar.ButtonX();
			this.labTimeAllowed = new DevComponents.DotNetBar.LabelX();
			this.comboGradeScheme = new DevComponents.DotNetBar.Controls.ComboBoxEx();
			this.lblGradingScheme = new DevComponents.DotNetBar.LabelX();
			this.btnFinish = new DevComponents.DotNetBar.ButtonX();
			this.btnNewGrade = new DevComponents.DotNetBar.ButtonX();
			this.btnEditGrade = new DevComponents.DotNetBar.ButtonX();
			this.lblTeachUserName = new DevComponents.DotNetBar.LabelX();
			this.numTimeAllowed = new examlib.UserControls.TimeBox();
			this.SuspendLayout();
			// 
			// tbExamTitle
			// 
			this.tbExamTitle.Location = new System.Drawing.Point(24, 42);
			this.tbExamTitle.Name = "tbExamTitle";
			this.tbExamTitle.Size = new System.Drawing.Size(379, 20);
			this.tbExamTitle.TabIndex = 0;
			this.tbExamTitle.TextChanged += new System.EventHandler(this.tbExamTitle_TextChanged);
			// 
			// labExamTitle
			// 
			this.labExamTitle.AutoSize = true;
			this.labExamTitle.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.labExamTitle.Location = new System.Drawing.Point(13, 22);
			this.labExamTitle.Name = "labExamTitle";
			this.labExamTitle.Size = new System.Drawing.Size(54, 15);
			this.labExamTitle.TabIndex = 1;
			this.labExamTitle.Text = "Exam Title";
			// 
			// chkAllowedBack
			// 
			this.chkAllowedBack.AutoSize = true;
			this.chkAllowedBack.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.chkAllowedBack.Checked = true;
			this.chkAllowedBack.CheckState = System.Windows.Forms.CheckState.Checked;
			this.chkAllowedBack.CheckValue = "Y";
			this.chkAllowedBack.Location = new System.Drawing.Point(24, 102);
			this.chkAllowedBack.Name = "chkAllowedBack";
			this.chkAllowedBack.Size = new System.Drawing.Size(263, 15);
			this.chkAllowedBack.TabIndex = 2;
			this.chkAllowedBack.Text = "Allow Students to go back to previous question(s)";
			// 
			// chkIsMarkLater
			// 
			this.chkIsMarkLater.AutoSize = true;
			this.chkIsMarkLater.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.chkIsMarkLater.Location = new System.Drawing.Point(24, 125);
			this.chkIsMarkLater.Name = "chkIsMarkLater";
			this.chkIsMarkLater.Size = new System.Drawing.Size(300, 15);
			this.chkIsMarkLater.TabIndex = 3;
			this.chkIsMarkLater.Text = "Turn Auto-Marking Off and Mark Manually after the exam";
			// 
			// chkRandomOrder
			// 
			this.chkRandomOrder.AutoSize = true;
			this.chkRandomOrder.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.chkRandomOrder.Location = new System.Drawing.Point(24, 148);
			this.chkRandomOrder.Name = "chkRandomOrder";
			this.chkRandomOrder.Size = new System.Drawing.Size(383, 15);
			this.chkRandomOrder.TabIndex = 5;
			this.chkRandomOrder.Text = "Randomise the order of questions for each student at the start of the exam";
			// 
			// btnTiming
			// 
			this.btnTiming.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnTiming.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnTiming.Location = new System.Drawing.Point(24, 206);
			this.btnTiming.Name = "btnTiming";
			this.btnTiming.Size = new System.Drawing.Size(96, 20);
			this.btnTiming.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnTiming.TabIndex = 19;
			this.btnTiming.Text = "Unlimited Time";
			// 
			// labTimeAllowed
			// 
			this.labTimeAllowed.AutoSize = true;
			this.labTimeAllowed.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.labTimeAllowed.Location = new System.Drawing.Point(13, 185);
			this.labTimeAllowed.Name = "labTimeAllowed";
			this.labTimeAllowed.Size = new System.Drawing.Size(119, 15);
			this.labTimeAllowed.TabIndex = 18;
			this.labTimeAllowed.Text = "Time Allowed For Exam";
			// 
			// comboGradeScheme
			// 
			this.comboGradeScheme.DisplayMember = "Text";
			this.comboGradeScheme.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
			this.comboGradeScheme.Enabled = false;
			this.comboGradeScheme.FormattingEnabled = true;
			this.comboGradeScheme.ItemHeight = 14;
			this.comboGradeScheme.Location = new System.Drawing.Point(32, 347);
			this.comboGradeScheme.Name = "comboGradeScheme";
			this.comboGradeScheme.Size = new System.Drawing.Size(217, 20);
			this.comboGradeScheme.TabIndex = 21;
			this.comboGradeScheme.Visible = false;
			// 
			// lblGradingScheme
			// 
			this.lblGradingScheme.AutoSize = true;
			this.lblGradingScheme.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.lblGradingScheme.Enabled = false;
			this.lblGradingScheme.Location = new System.Drawing.Point(24, 326);
			this.lblGradingScheme.Name = "lblGradingScheme";
			this.lblGradingScheme.Size = new System.Drawing.Size(85, 15);
			this.lblGradingScheme.TabIndex = 22;
			this.lblGradingScheme.Text = "Grading Scheme";
			this.lblGradingScheme.Visible = false;
			// 
			// btnFinish
			// 
			this.btnFinish.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnFinish.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnFinish.Location = new System.Drawing.Point(277, 237);
			this.btnFinish.Name = "btnFinish";
			this.btnFinish.Size = new System.Drawing.Size(130, 30);
			this.btnFinish.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnFinish.TabIndex = 23;
			this.btnFinish.Text = "F";
			// 
			// btnNewGrade
			// 
			this.btnNewGrade.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnNewGrade.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnNewGrade.Enabled = false;
			this.btnNewGrade.Location = new System.Drawing.Point(336, 347);
			this.btnNewGrade.Name = "btnNewGrade";
			this.btnNewGrade.Size = new System.Drawing.Size(75, 20);
			this.btnNewGrade.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnNewGrade.TabIndex = 24;
			this.btnNewGrade.Text = "New";
			this.btnNewGrade.Visible = false;
			// 
			// btnEditGrade
			// 
			this.btnEditGrade.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnEditGrade.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnEditGrade.Enabled = false;
			this.btnEditGrade.Location = new System.Drawing.Point(255, 347);
			this.btnEditGrade.Name = "btnEditGrade";
			this.btnEditGrade.Size = new System.Drawing.Size(75, 20);
			this.btnEditGrade.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnEditGrade.TabIndex = 25;
			this.btnEditGrade.Text = "Edit";
			this.btnEditGrade.Visible = false;
			// 
			// lblTeachUserName
			// 
			this.lblTeachUserName.AutoSize = true;
			this.lblTeachUserName.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.lblTeachUserName.Location = new System.Drawing.Point(43, 68);
			this.lblTeachUserName.Name = "lblTeachUserName";
			this.lblTeachUserName.Size = new System.Drawing.Size(125, 15);
			this.lblTeachUserName.TabIndex = 26;
			this.lblTeachUserName.Text = "Created By: <username>";
			// 
			// numTimeAllowed
			// 
			this.numTimeAllowed.Enabled = false;
			this.numTimeAllowed.Location = new System.Drawing.Point(132, 206);
			this.numTimeAllowed.Name = "numTimeAllowed";
			this.numTimeAllowed.Size = new System.Drawing.Size(91, 20);
			this.numTimeAllowed.TabIndex = 17;
			this.numTimeAllowed.Text = "00:00:00";
			this.numTimeAllowed.Value = ((long)(0));
			// 
			// ExamEditPanel
			// 
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
			this.Controls.Add(this.lblTeachUserName);
			this.Controls.Add(this.btnEditGrade);
			this.Controls.Add(this.btnNewGrade);
			this.Controls.Add(this.btnFinish);
			this.Controls.Add(this.lblGradingScheme);
			this.Controls.Add(this.comboGradeScheme);
			this.Controls.Add(this.btnTiming);
			this.Controls.Add(this.labTimeAllowed);
			this.Controls.Add(this.numTimeAllowed);
			this.Controls.Add(this.chkRandomOrder);
			this.Controls.Add(this.chkIsMarkLater);
			this.Controls.Add(this.chkAllowedBack);
			this.Controls.Add(this.labExamTitle);
			this.Controls.Add(this.tbExamTitle);
			this.Name = "ExamEditPanel";
			this.Padding = new System.Windows.Forms.Padding(10);
			this.Size = new System.Drawing.Size(501, 399);
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion

		private System.Windows.Forms.TextBox tbExamTitle;
		private DevComponents.DotNetBar.LabelX labExamTitle;
		private DevComponents.DotNetBar.Controls.CheckBoxX chkAllowedBack;
		private DevComponents.DotNetBar.Controls.CheckBoxX chkIsMarkLater;
		private DevComponents.DotNetBar.Controls.CheckBoxX chkRandomOrder;
		private DevComponents.DotNetBar.ButtonX btnTiming;
		private DevComponents.DotNetBar.LabelX labTimeAllowed;
		private examlib.UserControls.TimeBox numTimeAllowed;
		private DevComponents.DotNetBar.LabelX lblGradingScheme;
		private DevComponents.DotNetBar.Controls.ComboBoxEx comboGradeScheme;
		private DevComponents.DotNetBar.ButtonX btnFinish;
		private DevComponents.DotNetBar.ButtonX btnNewGrade;
		private DevComponents.DotNetBar.ButtonX btnEditGrade;
		private DevComponents.DotNetBar.LabelX lblTeachUserName;
	}
}
