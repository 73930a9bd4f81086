/*
 * Shows every question of an exam as one vertical, scrollable list for a print-style view, with a
 * caption label above each question. Assigning a non-null exam first calls UpdateLayout, which
 * rebuilds the panel's child controls from the exam's question count, and then calls Display,
 * which focuses the panel. Both methods re-post themselves to the UI thread through BeginInvoke
 * when they are called from another thread. The questionsItems list mirrors the QuestionDisplay
 * children, so ControlShutDown can reach each of them before the panel is emptied.
 */
namespace examlib.UserControls
{
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;

    using ClientExam;

    using DevComponents.DotNetBar;

    using examdata.client.examProperties;

    public class PrintDisplay : UserControl
    {
        private IContainer components = null;
        /// <summary>
        /// The current exam keeps its last non-null value, because the setter ignores null.
        /// </summary>
        private ExamDetail _ExamToDisplay;
        private Panel listPanel;
        private List<QuestionDisplay> questionsItems = new List<QuestionDisplay>();

        public PrintDisplay()
        {
            this.InitializeComponent();
        }

        public ExamDetail ExamToDisplay
        {
            get
            {
                return this._ExamToDisplay;
            }
            set
            {
                // A null assignment is dropped without clearing the view, so the previous exam
                // stays on screen.
                if (value != null)
                {
                    this._ExamToDisplay = value;
                    this.UpdateLayout();
                    this.Display();
                }
            }
        }

        public void UpdateLayout()
        {
            // Off the UI thread, the call is queued with BeginInvoke and returns at once, so the
            // layout is built later rather than by the time this method returns.
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new PrintDisplay.InvokeDelegate(this.UpdateLayout));
            }
            else if (this.ExamToDisplay != null)
            {
                // The panel's children and questionsItems are emptied together, so the list always
                // matches what is shown.
                this.listPanel.Controls.Clear();
                this.questionsItems.Clear();
                this.listPanel.SuspendLayout();
                this.SuspendLayout();
                // Items are centred on the panel's midpoint and clamped at 0. For example, a panel
                // width of 600 and a label width of 80 give a left of 260, and an item wider than
                // the panel starts at 0.
                int centerX = (this.listPanel.Size.Width / 2);
                // This is the running vertical offset: each label and each question goes below the
                // previous one with an 8-pixel gap.
                int top = 8;
                for (int i = 0; i < this.ExamToDisplay.GetNumberOfQuestions(); i++)
                {
                    LabelX label = new LabelX();
                    label.Text = string.Format("{0} {1}", ClientShell.getLanguagePhrase("Question"), i + 1);
                    label.AutoSize = true;
                    label.Visible = true;
                    int left = centerX - label.Size.Width / 2;
                    if (left < 0)
                    {
                        left = 0;
                    }
                    label.Location = new Point(left, top);
                    top += label.Size.Height + 8;
                    QuestionDisplay item = new QuestionDisplay();
                    item.TabIndex = i;
                    // SetQuestion(i) supplies the question for index i, and the item's Size is
                    // read only after this assignment, when the item is centred.
                    item.QuestionToDisplay = this.ExamToDisplay.SetQuestion(i);
                    left = centerX - (item.Size.Width / 2);
                    if (left < 0)
                    {
                        left = 0;
                    }
                    item.Location = new Point(left, top);
                    top += item.Size.Height + 8;
                    this.questionsItems.Add(item);
                    this.listPanel.Controls.Add(label);
                    this.listPanel.Controls.Add(item);
                }
                this.listPanel.ResumeLayout();
                this.ResumeLayout();
                base.Invalidate();
            }
        }

        public void Display()
        {
            if (this.InvokeRequired)
            {
                base.BeginInvoke(new PrintDisplay.InvokeDelegate(this.Display));
            }
            else if (this.ExamToDisplay != null)
            {
                this.listPanel.Focus();
            }
        }

        /// <summary>
        /// Calls ControlShutDown on every question display built by the last UpdateLayout, then
        /// removes all children from the panel.
        /// </summary>
        public void ControlShutDown()
        {
            if (this.questionsItems != null)
            {
                foreach (QuestionDisplay display in this.questionsItems)
                {
                    display.ControlShutDown();
                }
            }
            this.listPanel.Controls.Clear();
        }

        public void listPanel_MouseWheel(object sender, MouseEventArgs e)
        {
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.listPanel = new Panel();
            base.SuspendLayout();
            this.listPanel.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.listPanel.AutoScroll = true;
            this.listPanel.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.listPanel.Location = new Point(4, 4);
            this.listPanel.Name = "listPanel";
            this.listPanel.Size = new Size(0x296, 0x2a2);
            this.listPanel.TabIndex = 0;
            this.listPanel.Text = "panelEx1";
            this.listPanel.MouseWheel += new MouseEventHandler(this.listPanel_MouseWheel);
            base.AutoScaleDimensions = new SizeF(6f, 13f);
            base.AutoScaleMode = AutoScaleMode.None;
            base.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            base.Controls.Add(this.listPanel);
            base.Name = "PrintDisplay";
            base.Size = new Size(0x29d, 0x2a9);
            base.ResumeLayout(false);
        }

        /// <summary>
        /// This parameterless delegate posts UpdateLayout and Display back onto the UI thread.
        /// </summary>
        public delegate void InvokeDelegate();
    }
}
