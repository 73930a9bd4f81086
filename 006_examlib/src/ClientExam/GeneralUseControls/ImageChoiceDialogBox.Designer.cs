namespace ClientExam.GeneralUseControls
{
    partial class ImageChoiceDialogBox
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ImageChoiceDialogBox));
            this.btn1 = new DevComponents.DotNetBar.ButtonX();
            this.btn2 = new DevComponents.DotNetBar.ButtonX();
            this.txtFilename = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.lblQuestion = new DevComponents.DotNetBar.LabelX();
            this.btnAccept = new DevComponents.DotNetBar.ButtonX();
            this.SuspendLayout();
            // 
            // btn1
            // 
            this.btn1.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btn1.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btn1.Image = global::ClientExam.Properties.Resources.colourpic;
            this.btn1.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn1.Location = new System.Drawing.Point(0, 65);
            this.btn1.Name = "btn1";
            this.btn1.Size = new System.Drawing.Size(130, 115);
            this.btn1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btn1.TabIndex = 0;
            this.btn1.Text = "Reuse File already Imported.";
            this.btn1.Click += new System.EventHandler(this.btn1_Click);
            // 
            // btn2
            // 
            this.btn2.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btn2.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btn2.Image = global::ClientExam.Properties.Resources.attach;
            this.btn2.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn2.Location = new System.Drawing.Point(136, 65);
            this.btn2.Name = "btn2";
            this.btn2.Size = new System.Drawing.Size(130, 115);
            this.btn2.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btn2.TabIndex = 1;
            this.btn2.Text = "Use new File and Rename.";
            this.btn2.Click += new System.EventHandler(this.btn2_Click);
            // 
            // txtFilename
            // 
            this.txtFilename.Border.Class = "TextBoxBorder";
            this.txtFilename.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.txtFilename.Location = new System.Drawing.Point(0, 186);
            this.txtFilename.Name = "txtFilename";
            this.txtFilename.Size = new System.Drawing.Size(221, 20);
            this.txtFilename.TabIndex = 0;
            this.txtFilename.Text = "Filename";
            this.txtFilename.Visible = false;
            this.txtFilename.PreviewKeyDown += new System.Windows.Forms.PreviewKeyDownEventHandler(this.txtFilename_PreviewKeyDown);
            // 
            // lblQuestion
            // 
            this.lblQuestion.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblQuestion.Location = new System.Drawing.Point(0, 3);
            this.lblQuestion.Name = "lblQuestion";
            this.lblQuestion.Size = new System.Drawing.Size(266, 56);
            this.lblQuestion.TabIndex = 2;
            this.lblQuestion.Text = "Duplicate name already exists, please pick an option.";
            this.lblQuestion.TextAlignment = System.Drawing.StringAlignment.Center;
            this.lblQuestion.WordWrap = true;
            // 
            // btnAccept
            // 
            this.btnAccept.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnAccept.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnAccept.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnAccept.ImageFixedSize = new System.Drawing.Size(45, 40);
            this.btnAccept.Location = new System.Drawing.Point(227, 186);
            this.btnAccept.Name = "btnAccept";
            this.btnAccept.Size = new System.Drawing.Size(39, 20);
            this.btnAccept.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnAccept.TabIndex = 3;
            this.btnAccept.Text = "OK";
            this.btnAccept.Visible = false;
            this.btnAccept.Click += new System.EventHandler(this.btnAccept_Click);
            // 
            // ImageChoiceDialogBox
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(270, 208);
            this.ControlBox = false;
            this.Controls.Add(this.btnAccept);
            this.Controls.Add(this.txtFilename);
            this.Controls.Add(this.lblQuestion);
            this.Controls.Add(this.btn2);
            this.Controls.Add(this.btn1);
            this.DoubleBuffered = true;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(286, 221);
            this.Name = "ImageChoiceDialogBox";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Name Already Exists";
            this.TopMost = true;
            this.ResumeLayout(false);
        }

        private DevComponents.DotNetBar.ButtonX btn1;
        private DevComponents.DotNetBar.ButtonX btn2;
        private DevComponents.DotNetBar.LabelX lblQuestion;
        private DevComponents.DotNetBar.Controls.TextBoxX txtFilename;
        private DevComponents.DotNetBar.ButtonX btnAccept;
    }
}
