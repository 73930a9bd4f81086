namespace LanviRo
{
    partial class FrmReportConfide
    {
        private System.ComponentModel.IContainer components = null;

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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmReportConfide));
            this.lblIssue = new DevComponents.DotNetBar.LabelX();
            this.txtIssue = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.lblSendTo = new DevComponents.DotNetBar.LabelX();
            this.lblAnonymous = new DevComponents.DotNetBar.LabelX();
            this.lblConName = new DevComponents.DotNetBar.LabelX();
            this.txtConName = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.txtConEmail = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.lblConEmail = new DevComponents.DotNetBar.LabelX();
            this.txtConPhone = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.lblConPhone = new DevComponents.DotNetBar.LabelX();
            this.lblPref = new DevComponents.DotNetBar.LabelX();
            this.chkEmail = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.chkPhone = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.chkText = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.pnlSendTo = new System.Windows.Forms.Panel();
            this.sharpContactDisplay1 = new SharpContactDisplay();
            this.btnSubmit = new DevComponents.DotNetBar.ButtonX();
            this.btnCancel = new DevComponents.DotNetBar.ButtonX();
            this.chkAnonYes = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.chkInPerson = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.lblSchoolLogo = new System.Windows.Forms.Label();
            this.messagePanel = new System.Windows.Forms.Panel();
            this.lblMessage = new System.Windows.Forms.Label();
            this.OkBtn = new DevComponents.DotNetBar.ButtonX();
            this.normPanel = new System.Windows.Forms.Panel();
            this.pnlSendTo.SuspendLayout();
            this.messagePanel.SuspendLayout();
            this.normPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // lblIssue
            // 
            this.lblIssue.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblIssue.Location = new System.Drawing.Point(12, 6);
            this.lblIssue.Name = "lblIssue";
            this.lblIssue.Size = new System.Drawing.Size(249, 23);
            this.lblIssue.TabIndex = 0;
            this.lblIssue.Text = "Please detail the issue you wish to report:";
            // 
            // txtIssue
            // 
            this.txtIssue.Border.Class = "TextBoxBorder";
            this.txtIssue.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.txtIssue.Location = new System.Drawing.Point(12, 35);
            this.txtIssue.Multiline = true;
            this.txtIssue.Name = "txtIssue";
            this.txtIssue.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtIssue.Size = new System.Drawing.Size(353, 102);
            this.txtIssue.TabIndex = 1;
            // 
            // lblSendTo
            // 
            this.lblSendTo.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblSendTo.Location = new System.Drawing.Point(12, 143);
            this.lblSendTo.Name = "lblSendTo";
            this.lblSendTo.Size = new System.Drawing.Size(312, 23);
            this.lblSendTo.TabIndex = 2;
            this.lblSendTo.Text = "Please Select Who You wish to send your report to:";
            // 
            // lblAnonymous
            // 
            this.lblAnonymous.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblAnonymous.Location = new System.Drawing.Point(12, 360);
            this.lblAnonymous.Name = "lblAnonymous";
            this.lblAnonymous.Size = new System.Drawing.Size(213, 23);
            this.lblAnonymous.TabIndex = 4;
            this.lblAnonymous.Text = "Do you wish to remain anonymous?";
            // 
            // lblConName
            // 
            this.lblConName.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblConName.Location = new System.Drawing.Point(12, 389);
            this.lblConName.Name = "lblConName";
            this.lblConName.Size = new System.Drawing.Size(52, 23);
            this.lblConName.TabIndex = 7;
            this.lblConName.Text = "Name:";
            this.lblConName.TextAlignment = System.Drawing.StringAlignment.Far;
            // 
            // txtConName
            // 
            this.txtConName.Border.Class = "TextBoxBorder";
            this.txtConName.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.txtConName.Location = new System.Drawing.Point(70, 392);
            this.txtConName.Name = "txtConName";
            this.txtConName.Size = new System.Drawing.Size(231, 20);
            this.txtConName.TabIndex = 8;
            this.txtConName.WatermarkEnabled = false;
            this.txtConName.WordWrap = false;
            this.txtConName.TextChanged += new System.EventHandler(this.txtConName_TextChanged);
            // 
            // txtConEmail
            // 
            this.txtConEmail.Border.Class = "TextBoxBorder";
            this.txtConEmail.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.txtConEmail.Location = new System.Drawing.Point(70, 418);
            this.txtConEmail.Name = "txtConEmail";
            this.txtConEmail.Size = new System.Drawing.Size(231, 20);
            this.txtConEmail.TabIndex = 10;
            this.txtConEmail.WatermarkEnabled = false;
            this.txtConEmail.WordWrap = false;
            this.txtConEmail.TextChanged += new System.EventHandler(this.txtConEmail_TextChanged);
            // 
            // lblConEmail
            // 
            this.lblConEmail.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblConEmail.Location = new System.Drawing.Point(12, 415);
            this.lblConEmail.Name = "lblConEmail";
            this.lblConEmail.Size = new System.Drawing.Size(52, 23);
            this.lblConEmail.TabIndex = 9;
            this.lblConEmail.Text = "Email:";
            this.lblConEmail.TextAlignment = System.Drawing.StringAlignment.Far;
            // 
            // txtConPhone
            // 
            this.txtConPhone.Border.Class = "TextBoxBorder";
            this.txtConPhone.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.txtConPhone.Location = new System.Drawing.Point(70, 444);
            this.txtConPhone.Name = "txtConPhone";
            this.txtConPhone.Size = new System.Drawing.Size(231, 20);
            this.txtConPhone.TabIndex = 12;
            this.txtConPhone.WatermarkEnabled = false;
            this.txtConPhone.WordWrap = false;
            this.txtConPhone.TextChanged += new System.EventHandler(this.txtConPhone_TextChanged);
            // 
            // lblConPhone
            // 
            this.lblConPhone.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblConPhone.Location = new System.Drawing.Point(12, 441);
            this.lblConPhone.Name = "lblConPhone";
            this.lblConPhone.Size = new System.Drawing.Size(52, 23);
            this.lblConPhone.TabIndex = 11;
            this.lblConPhone.Text = "Phone:";
            this.lblConPhone.TextAlignment = System.Drawing.StringAlignment.Far;
            // 
            // lblPref
            // 
            this.lblPref.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblPref.Location = new System.Drawing.Point(307, 386);
            this.lblPref.Name = "lblPref";
            this.lblPref.Size = new System.Drawing.Size(173, 23);
            this.lblPref.TabIndex = 13;
            this.lblPref.Text = "Please contact me by";
            this.lblPref.Visible = false;
            // 
            // chkEmail
            // 
            this.chkEmail.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkEmail.Location = new System.Drawing.Point(307, 415);
            this.chkEmail.Name = "chkEmail";
            this.chkEmail.Size = new System.Drawing.Size(65, 23);
            this.chkEmail.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkEmail.TabIndex = 14;
            this.chkEmail.Text = "Email";
            this.chkEmail.Visible = false;
            // 
            // chkPhone
            // 
            this.chkPhone.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkPhone.Location = new System.Drawing.Point(307, 441);
            this.chkPhone.Name = "chkPhone";
            this.chkPhone.Size = new System.Drawing.Size(65, 23);
            this.chkPhone.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkPhone.TabIndex = 15;
            this.chkPhone.Text = "Phone";
            this.chkPhone.Visible = false;
            // 
            // chkText
            // 
            this.chkText.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkText.Location = new System.Drawing.Point(383, 441);
            this.chkText.Name = "chkText";
            this.chkText.Size = new System.Drawing.Size(65, 23);
            this.chkText.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkText.TabIndex = 16;
            this.chkText.Text = "Text";
            this.chkText.Visible = false;
            // 
            // pnlSendTo
            // 
            this.pnlSendTo.AutoScroll = true;
            this.pnlSendTo.BackColor = System.Drawing.SystemColors.Window;
            this.pnlSendTo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.pnlSendTo.Controls.Add(this.sharpContactDisplay1);
            this.pnlSendTo.Location = new System.Drawing.Point(12, 172);
            this.pnlSendTo.Name = "pnlSendTo";
            this.pnlSendTo.Size = new System.Drawing.Size(466, 182);
            this.pnlSendTo.TabIndex = 17;
            // 
            // sharpContactDisplay1
            // 
            this.sharpContactDisplay1.BackColor = System.Drawing.Color.Transparent;
            this.sharpContactDisplay1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.sharpContactDisplay1.Location = new System.Drawing.Point(1, 1);
            this.sharpContactDisplay1.Name = "sharpContactDisplay1";
            this.sharpContactDisplay1.Size = new System.Drawing.Size(434, 80);
            this.sharpContactDisplay1.TabIndex = 0;
            // 
            // btnSubmit
            // 
            this.btnSubmit.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnSubmit.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnSubmit.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnSubmit.Location = new System.Drawing.Point(403, 470);
            this.btnSubmit.Name = "btnSubmit";
            this.btnSubmit.Size = new System.Drawing.Size(75, 23);
            this.btnSubmit.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnSubmit.TabIndex = 18;
            this.btnSubmit.Text = "Submit";
            this.btnSubmit.Click += new System.EventHandler(this.btnSubmit_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(322, 470);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnCancel.TabIndex = 19;
            this.btnCancel.Text = "Cancel";
            // 
            // chkAnonYes
            // 
            this.chkAnonYes.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.chkAnonYes.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkAnonYes.Location = new System.Drawing.Point(231, 360);
            this.chkAnonYes.Name = "chkAnonYes";
            this.chkAnonYes.Size = new System.Drawing.Size(49, 23);
            this.chkAnonYes.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkAnonYes.TabIndex = 5;
            this.chkAnonYes.Text = "Yes";
            this.chkAnonYes.CheckedChanged += new System.EventHandler(this.chkAnonYes_Click);
            // 
            // chkInPerson
            // 
            this.chkInPerson.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkInPerson.Location = new System.Drawing.Point(378, 415);
            this.chkInPerson.Name = "chkInPerson";
            this.chkInPerson.Size = new System.Drawing.Size(93, 23);
            this.chkInPerson.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkInPerson.TabIndex = 20;
            this.chkInPerson.Text = "In Person";
            this.chkInPerson.Visible = false;
            // 
            // lblSchoolLogo
            // 
            this.lblSchoolLogo.Location = new System.Drawing.Point(371, 37);
            this.lblSchoolLogo.Name = "lblSchoolLogo";
            this.lblSchoolLogo.Size = new System.Drawing.Size(107, 102);
            this.lblSchoolLogo.TabIndex = 21;
            // 
            // messagePanel
            // 
            this.messagePanel.Controls.Add(this.lblMessage);
            this.messagePanel.Controls.Add(this.OkBtn);
            this.messagePanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.messagePanel.Location = new System.Drawing.Point(0, 0);
            this.messagePanel.Name = "messagePanel";
            this.messagePanel.Size = new System.Drawing.Size(493, 504);
            this.messagePanel.TabIndex = 22;
            this.messagePanel.Visible = false;
            // 
            // lblMessage
            // 
            this.lblMessage.Location = new System.Drawing.Point(120, 160);
            this.lblMessage.Name = "lblMessage";
            this.lblMessage.Size = new System.Drawing.Size(265, 105);
            this.lblMessage.TabIndex = 3;
            this.lblMessage.Text = "Message box text will go here";
            this.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // OkBtn
            // 
            this.OkBtn.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.OkBtn.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.OkBtn.Location = new System.Drawing.Point(214, 282);
            this.OkBtn.Name = "OkBtn";
            this.OkBtn.Size = new System.Drawing.Size(87, 23);
            this.OkBtn.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.OkBtn.TabIndex = 2;
            this.OkBtn.Text = "OK";
            this.OkBtn.Click += new System.EventHandler(this.OkBtn_Click);
            // 
            // normPanel
            // 
            this.normPanel.Controls.Add(this.lblSchoolLogo);
            this.normPanel.Controls.Add(this.chkInPerson);
            this.normPanel.Controls.Add(this.btnCancel);
            this.normPanel.Controls.Add(this.btnSubmit);
            this.normPanel.Controls.Add(this.pnlSendTo);
            this.normPanel.Controls.Add(this.chkText);
            this.normPanel.Controls.Add(this.chkPhone);
            this.normPanel.Controls.Add(this.chkEmail);
            this.normPanel.Controls.Add(this.lblPref);
            this.normPanel.Controls.Add(this.txtConPhone);
            this.normPanel.Controls.Add(this.lblConPhone);
            this.normPanel.Controls.Add(this.txtConEmail);
            this.normPanel.Controls.Add(this.lblConEmail);
            this.normPanel.Controls.Add(this.txtConName);
            this.normPanel.Controls.Add(this.lblConName);
            this.normPanel.Controls.Add(this.chkAnonYes);
            this.normPanel.Controls.Add(this.lblAnonymous);
            this.normPanel.Controls.Add(this.lblSendTo);
            this.normPanel.Controls.Add(this.txtIssue);
            this.normPanel.Controls.Add(this.lblIssue);
            this.normPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.normPanel.Location = new System.Drawing.Point(0, 0);
            this.normPanel.Name = "normPanel";
            this.normPanel.Size = new System.Drawing.Size(493, 504);
            this.normPanel.TabIndex = 22;
            // 
            // FrmReportConfide
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(493, 504);
            this.Controls.Add(this.normPanel);
            this.Controls.Add(this.messagePanel);
            this.DoubleBuffered = true;
            this.EnableGlass = false;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(550, 20000);
            this.Name = "FrmReportConfide";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Taltetra Form";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FrmReportConfide_FormClosing);
            this.Load += new System.EventHandler(this.FrmReportAbuse_Load);
            this.pnlSendTo.ResumeLayout(false);
            this.messagePanel.ResumeLayout(false);
            this.normPanel.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        private DevComponents.DotNetBar.LabelX lblIssue;
        private DevComponents.DotNetBar.Controls.TextBoxX txtIssue;
        private DevComponents.DotNetBar.LabelX lblSendTo;
        private DevComponents.DotNetBar.LabelX lblAnonymous;
        private DevComponents.DotNetBar.LabelX lblConName;
        private DevComponents.DotNetBar.Controls.TextBoxX txtConName;
        private DevComponents.DotNetBar.Controls.TextBoxX txtConEmail;
        private DevComponents.DotNetBar.LabelX lblConEmail;
        private DevComponents.DotNetBar.Controls.TextBoxX txtConPhone;
        private DevComponents.DotNetBar.LabelX lblConPhone;
        private DevComponents.DotNetBar.LabelX lblPref;
        private DevComponents.DotNetBar.Controls.CheckBoxX chkEmail;
        private DevComponents.DotNetBar.Controls.CheckBoxX chkPhone;
        private DevComponents.DotNetBar.Controls.CheckBoxX chkText;
        private System.Windows.Forms.Panel pnlSendTo;
        private SharpContactDisplay sharpContactDisplay1;
        private DevComponents.DotNetBar.ButtonX btnSubmit;
        private DevComponents.DotNetBar.ButtonX btnCancel;
        private DevComponents.DotNetBar.Controls.CheckBoxX chkAnonYes;
        private DevComponents.DotNetBar.Controls.CheckBoxX chkInPerson;
        private System.Windows.Forms.Label lblSchoolLogo;
        private System.Windows.Forms.Panel messagePanel;
        private System.Windows.Forms.Panel normPanel;
        private System.Windows.Forms.Label lblMessage;
        private DevComponents.DotNetBar.ButtonX OkBtn;
    }
}
