/*
 * Shows a fixed-size welcome dialog with a localized title and buttons, a caller-supplied
 * description and a logo scaled into a label. Each phrase is resolved through the LanguagePhrase
 * event when the form loads, and falls back to the key itself when no handler is attached. The
 * Load handler overwrites the description label with welcomeText, so the description must be set
 * through setWelcomeText rather than on the label directly. Continue records the form's position
 * in loc and closes with OK, while Exit closes with Cancel.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace LanviRo
{
    public class FrmConfideWelcome : DevComponents.DotNetBar.Office2007Form
    {
        /// <summary>
        /// Stays Point.Empty unless Continue is clicked, and then holds the form's location at that
        /// moment.
        /// </summary>
        public Point loc = Point.Empty;
        public delegate string delLanguageString(string str);
        public event delLanguageString LanguagePhrase;
        private string welcomeText;
        public FrmConfideWelcome()
        {
            InitializeComponent();
        }
        public IntPtr getHandle()
        {
            return Handle;
        }

        /// <summary>
        /// Runs on Load, so a LanguagePhrase handler attached after the form is shown does not
        /// translate these captions.
        /// </summary>
        private void FrmReportAbuse_Load(object sender, EventArgs e)
        {
            this.Text = GetPhrase("Confide");
            btncancel.Text = GetPhrase("Exit");
            btnContinue.Text = GetPhrase("Continue");
            lblWelcome.Text = GetPhrase("Welcome");
            lblWelcomeDesc.Text = welcomeText;
        }
        /// <summary>
        /// Without a handler the key comes back unchanged, so "Exit" is displayed as "Exit".
        /// </summary>
        internal string GetPhrase(string p)
        {
            if (LanguagePhrase != null)
            {
                return LanguagePhrase(p);
            }
            return p;
        }
        public void setSchoolLogo(Image img)
        {
            lblSchoolLogo.Image = clsUtils.scaleImageDownWtAspectRatio(img, lblSchoolLogo.Size);
        }
        public void setWelcomeText(string str)
        {
            // Kept in a field as well because the Load handler assigns the label from this field
            // again.
            welcomeText = str;
            lblWelcomeDesc.Text = welcomeText;
        }

        private void btncancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
        }

        private void btnContinue_Click(object sender, EventArgs e)
        {
            // Read before DialogResult is set, which closes the dialog.
            loc = this.Location;
            this.DialogResult = DialogResult.OK;
        }

        #region InitializeComponent
        //Required designer variable.
        private IContainer components = null;
        private DevComponents.DotNetBar.LabelX lblWelcome;
        private DevComponents.DotNetBar.LabelX lblWelcomeDesc;
        private DevComponents.DotNetBar.ButtonX btnContinue;
        private DevComponents.DotNetBar.ButtonX btncancel;
        private System.Windows.Forms.Label lblSchoolLogo;

        //Clean up any resources being used.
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
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmConfideWelcome));
            this.lblWelcome = new DevComponents.DotNetBar.LabelX();
            this.lblWelcomeDesc = new DevComponents.DotNetBar.LabelX();
            this.btnContinue = new DevComponents.DotNetBar.ButtonX();
            this.btncancel = new DevComponents.DotNetBar.ButtonX();
            this.lblSchoolLogo = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lblWelcome
            // 
            this.lblWelcome.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblWelcome.Font = new System.Drawing.Font("Microsoft Sans Serif", 26.25F);
            this.lblWelcome.Location = new System.Drawing.Point(103, 12);
            this.lblWelcome.Name = "lblWelcome";
            this.lblWelcome.Size = new System.Drawing.Size(219, 72);
            this.lblWelcome.TabIndex = 0;
            this.lblWelcome.Text = "Welcome";
            this.lblWelcome.TextAlignment = System.Drawing.StringAlignment.Center;
            // 
            // lblWelcomeDesc
            // 
            this.lblWelcomeDesc.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblWelcomeDesc.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F);
            this.lblWelcomeDesc.Location = new System.Drawing.Point(12, 90);
            this.lblWelcomeDesc.Name = "lblWelcomeDesc";
            this.lblWelcomeDesc.Size = new System.Drawing.Size(421, 280);
            this.lblWelcomeDesc.TabIndex = 1;
            this.lblWelcomeDesc.Text = "THis is where all the text from the schools definition will go";
            this.lblWelcomeDesc.TextAlignment = System.Drawing.StringAlignment.Center;
            this.lblWelcomeDesc.TextLineAlignment = System.Drawing.StringAlignment.Near;
            this.lblWelcomeDesc.WordWrap = true;
            // 
            // btnContinue
            // 
            this.btnContinue.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnContinue.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.btnContinue.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;
            this.btnContinue.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnContinue.Location = new System.Drawing.Point(358, 376);
            this.btnContinue.Name = "btnContinue";
            this.btnContinue.Size = new System.Drawing.Size(75, 23);
            this.btnContinue.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnContinue.TabIndex = 2;
            this.btnContinue.Text = "Continue";
            this.btnContinue.Click += new System.EventHandler(this.btnContinue_Click);
            // 
            // btncancel
            // 
            this.btncancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btncancel.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.btncancel.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;
            this.btncancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btncancel.Location = new System.Drawing.Point(12, 376);
            this.btncancel.Name = "btncancel";
            this.btncancel.Size = new System.Drawing.Size(75, 23);
            this.btncancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btncancel.TabIndex = 3;
            this.btncancel.Text = "Exit";
            this.btncancel.Click += new System.EventHandler(this.btncancel_Click);
            // 
            // lblSchoolLogo
            // 
            this.lblSchoolLogo.Location = new System.Drawing.Point(328, 9);
            this.lblSchoolLogo.Name = "lblSchoolLogo";
            this.lblSchoolLogo.Size = new System.Drawing.Size(105, 75);
            this.lblSchoolLogo.TabIndex = 4;
            // 
            // FrmConfideWelcome
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(445, 411);
            this.Controls.Add(this.lblSchoolLogo);
            this.Controls.Add(this.btncancel);
            this.Controls.Add(this.btnContinue);
            this.Controls.Add(this.lblWelcomeDesc);
            this.Controls.Add(this.lblWelcome);
            this.DoubleBuffered = true;
            this.EnableGlass = false;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Name = "FrmConfideWelcome";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Taltetra Form";
            this.Load += new System.EventHandler(this.FrmReportAbuse_Load);
            this.ResumeLayout(false);

        }


        #endregion
    }
}
