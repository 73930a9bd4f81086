/*
 * Shows one exam question in a dialog, either as a read-only preview or for marking. In marking
 * mode the constructor fills a drop-down with marks from zero to the question's maximum and
 * preselects any existing mark. Accept then parses the box's text into newMark and returns
 * DialogResult.Yes. In preview mode the mark box and Cancel button are hidden, and Accept just
 * closes. However the form closes, the question control is shut down.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using examdata;
using examdata.client;
using examProperties = examdata.client.examProperties;
using System.Xml.Serialization;
using DevComponents.AdvTree;

namespace ClientExam {
    public class QuestionPreviewAndMark : Form {
        public enum Type {
            preview,
            Mark
        }

        /// <summary>
        /// Starts as the answer's current mark and is overwritten only when Accept parses a number,
        /// so callers should read it after a Yes result.
        /// </summary>
        public int newMark;

        private System.ComponentModel.IContainer components = null;
        private ButtonX btnAccept;
        private ButtonX btnReject;
        private Panel panel1;
        private ComboBoxEx markBox;
        private QuestionAndAnswerControl questionDisplay1;

        public QuestionPreviewAndMark(examProperties.Question quest, Type displayType) {
            questionDisplay1 = new QuestionAndAnswerControl(false);
            InitializeComponent();
            this.DoubleBuffered = true;
            this.Icon = ClientExam.Properties.Resources.taltetraIcon;

            this.btnAccept.Text = ClientShell.getLanguagePhrase("Accept");
            this.btnReject.Text = ClientShell.getLanguagePhrase("Cancel");

            questionDisplay1.QuestionToDisplay = quest;
            questionDisplay1.Visible = true;
            if (displayType == Type.Mark) {
                this.Text = "ExamSuite - " + ClientShell.getLanguagePhrase("Review / Mark");
                newMark = quest.answerDetail.mark();
                int df = quest.answerDetail.maxMarks();
                // With a maximum below one the list stays empty and the mark has to be typed.
                if (df < 1) {
                    this.markBox.MaxDropDownItems = 1;
                    markBox.Items.Clear();
                } else {
                    // Raised by one so the list includes the maximum itself: a maximum of 3 gives
                    // the items "0" to "3".
                    df++;
                    this.markBox.MaxDropDownItems = df;
                    markBox.Items.Clear();
                    for (int i = 0; i < df; i++) {
                        this.markBox.Items.Add(i.ToString());
                    }
                }
                // A negative mark leaves the box blank, so Accept refuses until a mark is chosen
                // or typed.
                if (newMark > -1) {
                    this.markBox.Text = newMark.ToString();
                }
                this.questionDisplay1.lockDisplayForMarking(true);
                this.btnAccept.Text = ClientShell.getLanguagePhrase("Accept");
                this.btnReject.Visible = true;
                this.markBox.Visible = true;
            } else {
                this.Text = "ExamSuite - " + ClientShell.getLanguagePhrase("Preview");
                // In preview, Enter no longer presses Accept, and Escape closes through the
                // relabelled Accept button.
                this.AcceptButton = null;
                this.CancelButton = btnAccept;
                this.btnAccept.Text = ClientShell.getLanguagePhrase("Close");
                this.btnReject.Visible = false;
                this.markBox.Visible = false;
            }
        }

        private void btnAccept_Click(object sender, EventArgs e) {
            // A hidden mark box means preview mode.
            if (!this.markBox.Visible) {
                this.Close();
                return;
            }
            int parseResult;
            // Text that isn't a whole number keeps the dialog open and shows a prompt.
            if (Int32.TryParse(this.markBox.Text, out parseResult)) {
                newMark = parseResult;
                this.DialogResult = DialogResult.Yes;
            } else {
                MessageBoxEx.Show(ClientShell.getLanguagePhrase("Please enter a mark for this answer to continue."),
                    ClientShell.getLanguagePhrase("Enter An Exam Score"));
            }
        }

        /// <summary>
        /// The button's DialogResult is Cancel, so clicking it closes the dialog with no code here.
        /// </summary>
        private void btnReject_Click(object sender, EventArgs e) {
        }

        private void QuestionShower_FormClosed(object sender, FormClosedEventArgs e) {
            questionDisplay1.ControlShutDown();
        }

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Fills the form with the question display above a bottom-docked panel holding the mark
        /// box and both buttons.
        /// </summary>
        private void InitializeComponent() {
            this.btnAccept = new ButtonX();
            this.btnReject = new ButtonX();
            this.panel1 = new Panel();
            this.markBox = new ComboBoxEx();
            this.questionDisplay1 = new QuestionAndAnswerControl(false);
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            //
            // btnAccept
            //
            this.btnAccept.AccessibleRole = AccessibleRole.PushButton;
            this.btnAccept.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Right)));
            this.btnAccept.ColorTable = eButtonColor.OrangeWithBackground;
            this.btnAccept.Location = new Point(565, 3);
            this.btnAccept.Name = "btnAccept";
            this.btnAccept.Size = new Size(75, 23);
            this.btnAccept.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btnAccept.TabIndex = 1;
            this.btnAccept.Text = "Accept";
            this.btnAccept.Click += new EventHandler(this.btnAccept_Click);
            //
            // btnReject
            //
            this.btnReject.AccessibleRole = AccessibleRole.PushButton;
            this.btnReject.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Left)));
            this.btnReject.ColorTable = eButtonColor.OrangeWithBackground;
            this.btnReject.DialogResult = DialogResult.Cancel;
            this.btnReject.Location = new Point(3, 3);
            this.btnReject.Name = "btnReject";
            this.btnReject.Size = new Size(75, 23);
            this.btnReject.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btnReject.TabIndex = 2;
            this.btnReject.Text = "Cancel";
            this.btnReject.Click += new EventHandler(this.btnReject_Click);
            //
            // panel1
            //
            this.panel1.Controls.Add(this.markBox);
            this.panel1.Controls.Add(this.btnAccept);
            this.panel1.Controls.Add(this.btnReject);
            this.panel1.Dock = DockStyle.Bottom;
            this.panel1.Location = new Point(0, 571);
            this.panel1.Name = "panel1";
            this.panel1.Size = new Size(643, 31);
            this.panel1.TabIndex = 4;
            //
            // markBox
            //
            this.markBox.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Right)));
            this.markBox.DisplayMember = "Text";
            this.markBox.DrawMode = DrawMode.OwnerDrawFixed;
            this.markBox.FormattingEnabled = true;
            this.markBox.ItemHeight = 14;
            this.markBox.Location = new Point(485, 6);
            this.markBox.Name = "markBox";
            this.markBox.Size = new Size(74, 20);
            this.markBox.Style = eDotNetBarStyle.StyleManagerControlled;
            this.markBox.TabIndex = 3;
            //
            // questionDisplay1
            //
            this.questionDisplay1.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.questionDisplay1.BackColor = Color.White;
            this.questionDisplay1.BorderStyle = BorderStyle.FixedSingle;
            this.questionDisplay1.Dock = DockStyle.Fill;
            this.questionDisplay1.Location = new Point(0, 0);
            this.questionDisplay1.Name = "questionDisplay1";
            this.questionDisplay1.QuestionToDisplay = null;
            this.questionDisplay1.Size = new Size(643, 571);
            this.questionDisplay1.TabIndex = 25;
            //
            // QuestionPreviewAndMark
            //
            this.AcceptButton = this.btnAccept;
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.btnReject;
            this.ClientSize = new Size(643, 602);
            this.Controls.Add(this.questionDisplay1);
            this.Controls.Add(this.panel1);
            this.MinimumSize = new Size(499, 522);
            this.Name = "QuestionPreviewAndMark";
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "QuestionShower";
            this.FormClosed += new FormClosedEventHandler(this.QuestionShower_FormClosed);
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
