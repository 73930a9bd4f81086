/*
 * Lets the author mark correct answers and limit how many options may be selected in a
 * multiple-choice answer. The embedded EditPanelGenericMark handles marking, while this panel owns
 * the limit: a MaxToSelect of 0 means unlimited, and a positive value is shown and edited in a
 * NumericUpDown. The button toggles between the two modes and remembers the last limit. Every new
 * limit passes through validateMaxChoices, which reconciles it with the answers already marked
 * correct before saving. The progSetting flag lets code move the NumericUpDown without its
 * ValueChanged handler treating the change as user input.
 */
#region

using System;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using examdata.client.examProperties.answers;
using examlib;
using examlib.UserControls;
using examlib.UserControls.MultiChoiceUI;
using examlib.Usercontrols;

#endregion

namespace ClientExam.QuestionWizard.ChoiceEditPanels
{
    public class EditPanelChoiceCorrect : SuperEditPanel
    {
        #region State enum

        /// <summary>
        /// UNLIMIT mirrors MaxToSelect == 0 and MAXCHOICE a positive limit. setupChoiceButtons
        /// keeps this in step with the button text and with whether the number box is enabled.
        /// </summary>
        private enum State
        {
            UNLIMIT = 0,
            MAXCHOICE
        };

        #endregion

        #region Properties

        private EditMultiChoice _ctrl;
        private MultiChoice _answer;
        private State ChoiceState;
        /// <summary>
        /// True while code sets numMaxChoices.Value, so that numMaxChoices_ValueChanged ignores the
        /// change it raises.
        /// </summary>
        private bool progSetting;

        #endregion

        /// <summary>
        /// The last positive limit, restored when switching back from unlimited. It starts at 1, so
        /// the first switch to a limit gives 1.
        /// </summary>
        private int prevSelection = 1;

        #region Constructors

        public EditPanelChoiceCorrect()
        {
            InitializeComponent();
            DoubleBuffered = true;
            // hack to pre-init the surface area so the first update is fast.
            // not sure why it's slow on first paword frame, it's just
            // a plane panel that hasn't been drawn to yet.
            // we might be able to remove this when we have the painting
            // done earlier, but it will still have the delay each time a new area
            // has it's first draw occur.

            IntPtr handle = Handle;
        }

        #endregion

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Correct Answers");
        }

        public override String ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("selecting correct answers and maximum selections");
        }

        /// <summary>
        /// The fields and all event wiring are set here, not in the constructor, so nothing reacts
        /// to clicks, value changes or visibility until this runs.
        /// </summary>
        public void init(MultiChoice Answer, EditMultiChoice ctrl)
        {
            base.init(Answer, ctrl);
            editPanelGenericMark1.init(Answer, ctrl);
            
            _ctrl = ctrl;
            _answer = Answer;

            btnMaxChoices.Click += btnMaxChoices_Click;
            numMaxChoices.ValueChanged += numMaxChoices_ValueChanged;
            // The label text is set before the button and number box are placed, because their
            // positions are chained off the label's right edge.
            labChoices.Location = new System.Drawing.Point(8, 8);labChoices.Text = ClientShell.getLanguagePhrase("Max Selections") + "=";
            btnMaxChoices.Location = new System.Drawing.Point(labChoices.Right + 3, 8);
            numMaxChoices.Location = new System.Drawing.Point(btnMaxChoices.Right + 3, 8);

            
            // This is called with the stored limit itself, so validateMaxChoices is skipped and
            // nothing is saved while the display is being set up.
            setupChoiceButtons(_answer.MaxToSelect);
            VisibleChanged +=EditPanelChoiceCorrect_VisibleChanged;
        }

        

        private void EditPanelChoiceCorrect_VisibleChanged(object sender, EventArgs e)
        {
            // While this step is shown, the EditMultiChoice control displays AnswerView.Correct.
            if (Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Click to set correct answers,")+"\r\n"+
                              ClientShell.getLanguagePhrase("and set the maximum number of selections allowed"));
                _ctrl.ViewOnly(AnswerView.Correct);
            }
        }

        

        #region maximum selections

        private void btnMaxChoices_Click(object sender, EventArgs e)
        {
            // Toggles the mode. With a limit of 3, one click stores 3 in prevSelection and sets 0
            // (unlimited); a second click restores 3.
            switch (ChoiceState)
            {
                case State.UNLIMIT:
                    setupChoiceButtons(prevSelection);
                    break;
                case State.MAXCHOICE:
                    prevSelection = _answer.MaxToSelect;
                    setupChoiceButtons(0);
                    break;
            }
        }

        private void setupChoiceButtons(Int32 value)
        {
            if (value == 0)
            {                
                ChoiceState = State.UNLIMIT;
                btnMaxChoices.Text = ClientShell.getLanguagePhrase("Unlimited Choices");
                numMaxChoices.Enabled = false;
            }
            else
            {                
                ChoiceState = State.MAXCHOICE;
                btnMaxChoices.Text = ClientShell.getLanguagePhrase("Max Selections") + "=";
                numMaxChoices.Enabled = true;
                progSetting = true;
                // NumericUpDown throws if the value lies outside its Minimum and Maximum, which
                // the designer code leaves at their defaults of 0 and 100.
                numMaxChoices.Value = value;
                progSetting = false;
            }
            // Only a real change is validated and saved.
            if (_answer.MaxToSelect != value)
            {
                validateMaxChoices(value);
            }            
        }

        private void numMaxChoices_ValueChanged(object sender, EventArgs e)
        {
            if (progSetting == false)
            {
                Int32 newMaxChoices = (Int32) numMaxChoices.Value;
                // A user value of 0, or one equal to the current limit, is undone by writing
                // MaxToSelect back. Unlimited is reached only through the mode button.
                if (newMaxChoices > 0 && _answer.MaxToSelect != newMaxChoices)
                {
                    validateMaxChoices(newMaxChoices);
                    saveAndReDisplayAnswer();   
                }
                else
                {
                    // revert to the previous
                    progSetting = true;
                    numMaxChoices.Value = _answer.MaxToSelect;
                    progSetting = false;
                }
            }
        }

        /// <summary>
        /// Applies a limit after checking it against correctCount, and zero is always accepted. If
        /// more answers are marked correct than the new limit allows, the author chooses. Yes keeps
        /// the marks and sets the limit to correctCount instead, so 3 correct answers and a
        /// requested 2 give 3. No clears every correct mark and then applies the requested limit.
        /// </summary>
        private void validateMaxChoices(Int32 newMaxChoices)
        {
            if (newMaxChoices == 0)
            {
                // this is fine, so update
                _answer.MaxToSelect = newMaxChoices;
                SaveOnly();
            }
            else
            {
               
                
                // check the current correct choice count to see it's not greater than the maximum allowed.
                if (_answer.correctCount > newMaxChoices)
                {
                    DialogResult result = MessageBoxEx.Show(this,
                                                            ClientShell.getLanguagePhrase("Set the maximum selections to the number of correct answers currently displayed?")+"\r\n"+
                                                            ClientShell.getLanguagePhrase("Clicking 'No' will clear Current Correct Answers."),
                                                            ClientShell.getLanguagePhrase("To Many Selections"),
                                                            MessageBoxButtons.YesNo);
                    
                   

                    if (result == DialogResult.Yes)
                    {
                        progSetting = true;
                        numMaxChoices.Value = _answer.correctCount;
                        _answer.MaxToSelect = _answer.correctCount;
                        progSetting = false;
                        SaveOnly();
                        // Returns early so that the requested, smaller value is not written over
                        // the correctCount limit below.
                        return;
                    }
                    else
                    {
                        _answer.ClearCorrectAnswers();
                        redisplayAnswer();
                    }
                }                    
                progSetting = true;
                _answer.MaxToSelect = newMaxChoices;
                numMaxChoices.Value = newMaxChoices;
                progSetting = false;
                
                SaveOnly();
            }
        }

        #endregion

        #region Component Designer generated code

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.labChoices = new System.Windows.Forms.Label();
            this.btnMaxChoices = new DevComponents.DotNetBar.ButtonX();
            this.numMaxChoices = new System.Windows.Forms.NumericUpDown();
            this.editPanelGenericMark1 = new EditPanelGenericMark();
            ((System.ComponentModel.ISupportInitialize)(this.numMaxChoices)).BeginInit();
            this.SuspendLayout();
            // 
            // labChoices
            // 
            this.labChoices.AutoSize = true;
            this.labChoices.Location = new System.Drawing.Point(8, 5);
            this.labChoices.Name = "labChoices";
            this.labChoices.Size = new System.Drawing.Size(68, 13);
            this.labChoices.TabIndex = 19;
            this.labChoices.Text = "Max Choices";
            // 
            // btnMaxChoices
            // 
            this.btnMaxChoices.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnMaxChoices.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat;
            this.btnMaxChoices.Location = new System.Drawing.Point(117, 3);
            this.btnMaxChoices.Name = "btnMaxChoices";
            this.btnMaxChoices.Size = new System.Drawing.Size(115, 20);
            this.btnMaxChoices.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnMaxChoices.TabIndex = 18;
            this.btnMaxChoices.Text = "Unlimited Choices";
            // 
            // numMaxChoices
            // 
            this.numMaxChoices.Enabled = false;
            this.numMaxChoices.Location = new System.Drawing.Point(238, 3);
            this.numMaxChoices.Name = "numMaxChoices";
            this.numMaxChoices.Size = new System.Drawing.Size(39, 20);
            this.numMaxChoices.TabIndex = 17;
            // 
            // editPanelGenericMark1
            // 
            this.editPanelGenericMark1.AutoSize = true;
            this.editPanelGenericMark1.Location = new System.Drawing.Point(8, 29);
            this.editPanelGenericMark1.MinimumSize = new System.Drawing.Size(302, 62);
            this.editPanelGenericMark1.Name = "editPanelGenericMark1";
            this.editPanelGenericMark1.Size = new System.Drawing.Size(322, 64);
            this.editPanelGenericMark1.TabIndex = 20;
            // 
            // EditPanelChoiceCorrect
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.editPanelGenericMark1);
            this.Controls.Add(this.numMaxChoices);
            this.Controls.Add(this.labChoices);
            this.Controls.Add(this.btnMaxChoices);
            this.Name = "EditPanelChoiceCorrect";
            this.Size = new System.Drawing.Size(496, 193);
            ((System.ComponentModel.ISupportInitialize)(this.numMaxChoices)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label labChoices;
        private ButtonX btnMaxChoices;
        private NumericUpDown numMaxChoices;
        private EditPanelGenericMark editPanelGenericMark1;

        #endregion
    }
}
