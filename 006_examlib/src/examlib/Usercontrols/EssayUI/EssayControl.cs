/*
 * Shows an essay answer in a RichTextBox that fills the control. Text the user types is copied
 * into the answer unless answers are locked or the text is being set by code. DisplayControl loads
 * the answer's text and colours with progChange set, and when the box is read-only it highlights
 * in yellow every occurrence of each correct keyword. Locking for marking makes the box read-only
 * and changes the instruction text returned by HowToStr.
 */
using ClientExam;
using examlib.Usercontrols;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace examlib.UserControls.EssayUI
{
    public class EssayControl : CustomUserControl
    {
        protected Essay _answer;

        /// <summary>
        /// True while code assigns the text, so the TextChanged handlers here and in subclasses do
        /// not save it as user input.
        /// </summary>
        protected bool progChange = false;

        private IContainer components = null;
        protected RichTextBox EssayTextBox;

        /// <summary>
        /// Initial instruction text, replaced when the display is locked for marking.
        /// </summary>
        private string howToString = ClientShell.getLanguagePhrase("Type your answer below.");

        public EssayControl()
        {
            InitializeComponent();
            EssayTextBox.Text = ClientShell.getLanguagePhrase("<Type Answer Here>");
        }

        internal override String HowToStr()
        {
            return howToString;
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "sender", Justification="no use")]
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "e", Justification="no use")]
        internal override void OnScroll(object sender, ScrollEventArgs e)
        {
        }

        #region CustomUserControl methods

        protected override void setQuestionToDisplay(Question value)
        {
            if (value != null && value.answerDetail is Essay)
            {
                _question = value;
                _answer = (Essay)_question.answerDetail;
                UpdateLayout();
                Display();
            }
        }

        protected override void UpdateLayoutControl()
        {
        }

        protected override void DisplayControl()
        {
            // Set before the text is assigned so the assignment does not count as an edit.
            progChange = true;
            this.BackColor = _answer.BackColor;
            this.Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
            EssayTextBox.Font = this.Font;
            EssayTextBox.ForeColor = _answer.ForeColor;
            // Clears the 235 by 130 minimum that the designer sets.
            MinimumSize = new System.Drawing.Size(0, 0);
            EssayTextBox.Text = _answer.UserText;
            // Keywords are highlighted only while the box is read-only, which is the case after it
            // is locked for marking or put in the keyword view.
            if (EssayTextBox.ReadOnly)
            {
                highlightKeyWords();
            }
            // This subscription is removed in ControlShutDown.
            EssayTextBox.TextChanged += new System.EventHandler(this.EssayTextBox_TextChanged);
            progChange = false;
            ActiveControl = EssayTextBox;
            // Drops the selection that highlighting leaves behind and puts the caret at the start.
            EssayTextBox.Select(0, 0);
            OnLayoutAnswerControl(new object(), EventArgs.Empty);
        }

        private void EssayTextBox_TextChanged(object sender, System.EventArgs e)
        {
            if (!LockedNoMoreAnswers && !progChange)
            { // only save if this is pressed by the user and not the software and the user is notlocked
                _answer.UserText = EssayTextBox.Text;
            }
        }


        protected override void ControlShutDown()
        {
            EssayTextBox.TextChanged -= new System.EventHandler(this.EssayTextBox_TextChanged);
        }

        internal override void lockDisplayforMarking(Boolean lockDisplay)
        {
            this.EssayTextBox.ReadOnly = lockDisplay;
            // The instruction phrase is replaced whatever value the flag has.
            howToString = ClientShell.getLanguagePhrase("The correct keywords are highlighted in yellow.");
        }

        /// <summary>
        /// For each non-empty keyword, the text is searched from the end of the last match, so
        /// matches never overlap: "ab" in "ababab" is found at 0, 2 and 4. Each match is selected
        /// and its background set to yellow. IndexOf with a string argument is case-sensitive and
        /// culture-sensitive.
        /// </summary>
        private void highlightKeyWords()
        {
            if (String.IsNullOrEmpty(EssayTextBox.Text))
            {
                return;
            }
            foreach (string s in _answer.CorrectAnswers)
            {
                if (String.IsNullOrEmpty(s))
                {
                    continue;
                }
                int index = 0;
                while (index < EssayTextBox.Text.Length)
                {
                    index = EssayTextBox.Text.IndexOf(s, index);
                    if (index == -1)
                    {
                        break;
                    }
                    EssayTextBox.SelectionStart = index;
                    EssayTextBox.SelectionLength = s.Length;
                    EssayTextBox.SelectionBackColor = Color.Yellow;
                    index += s.Length;
                }
            }
        }

        #endregion

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Disposes the designer container, if there is one, before the base control is
            // disposed.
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
            this.EssayTextBox = new System.Windows.Forms.RichTextBox();
            this.SuspendLayout();
            // 
            // EssayTextBox
            // 
            this.EssayTextBox.AcceptsTab = true;
            this.EssayTextBox.Dock = DockStyle.Fill;
            this.EssayTextBox.HideSelection = false;
            this.EssayTextBox.Location = new System.Drawing.Point(0, 0);
            this.EssayTextBox.Multiline = true;
            this.EssayTextBox.Name = "EssayTextBox";
            this.EssayTextBox.Size = new System.Drawing.Size(1233, 713);
            this.EssayTextBox.TabIndex = 0;
            this.EssayTextBox.Text = "<Type Answer Here>";
            // 
            // EssayControl
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.Controls.Add(this.EssayTextBox);
            this.Dock = DockStyle.Fill;
            this.MinimumSize = new System.Drawing.Size(235, 130);
            this.Name = "EssayControl";
            this.Size = new System.Drawing.Size(1233, 713);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
