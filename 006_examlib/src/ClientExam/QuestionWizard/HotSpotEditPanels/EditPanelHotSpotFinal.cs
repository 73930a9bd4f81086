/*
 * Final hotspot wizard step: sets how hotspots are drawn, how many may be selected, and which are
 * correct, with the marking settings handled by an embedded generic mark panel. init must be
 * called after construction; it fills the draw-mode combo with localized phrases, selects the one
 * matching the answer, wires the handlers, lines the controls up in one row and applies the stored
 * selection limit. The toggle button and the numeric box both send a new limit through
 * validateMaxChoices, which checks it against the number of correct answers and saves. The
 * progSetting flag marks numeric writes made by code, so the ValueChanged handler ignores them.
 */
using System;
using System.Windows.Forms;

using examlib;
using examdata;
using TaltetraUtils;
using examdata.client.examProperties.answers;

namespace ClientExam.QuestionWizard.HotSpotEditPanels
{
	public class EditPanelHotSpotFinal : SuperEditPanel
    {
        /// <summary>
        /// UNLIMIT pairs with a stored MaxToSelect of 0 and a disabled numeric box; MAXCHOICE pairs
        /// with a positive limit that the user can edit.
        /// </summary>
        enum State { UNLIMIT, MAXCHOICE };
        private examlib.UserControls.HotSpotUI.EditHotSpotCtrl _ctrl;
        private examdata.client.examProperties.answers.HotSpot _answer;
        private DevComponents.DotNetBar.Controls.ComboBoxEx        cmbDrawMode;
        private EditPanelGenericMark editPanelGenericMark1;
        private NumericUpDown numMaxChoices;
        private Label labChoices;
        private DevComponents.DotNetBar.ButtonX btnMaxChoices;

        private System.ComponentModel.Container components = null;
        /// <summary>
        /// True only while code writes numMaxChoices.Value, so numMaxChoices_ValueChanged skips
        /// those writes instead of validating and saving again.
        /// </summary>
        private bool progSetting;
        private State ChoiceState;

        /// <summary>
        /// Limit restored when switching back from unlimited; starting at 1 means the first switch
        /// from unlimited gives a limit of 1.
        /// </summary>
        private int prevSelection = 1;

        public EditPanelHotSpotFinal()
        {
            InitializeComponent();
            DoubleBuffered = true;
            // Reading Handle forces the window handle to be created now.
            var x = this.Handle;
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Correct Answers");
        }
        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Correct Answer Setup and to set how hotspots are displayed (invisible, outline or filled in)");
        }

		public void init(examdata.client.examProperties.answers.HotSpot answer, examlib.UserControls.HotSpotUI.EditHotSpotCtrl ctrl)
		{
			base.init(answer, ctrl);
			editPanelGenericMark1.init(answer, ctrl);
			_answer = answer;
			_ctrl = ctrl;
			cmbDrawMode.Items.Add(ClientShell.getLanguagePhrase("Hotspot Drawn Filled in"));
			cmbDrawMode.Items.Add(ClientShell.getLanguagePhrase("Hotspot Outline only Drawn"));
			cmbDrawMode.Items.Add(ClientShell.getLanguagePhrase("Hotspot Invisible"));
			// The initial selection is made before the SelectedValueChanged handler is attached,
			// so loading the saved mode does not trigger a save.
			switch (_answer.hotSpotMode) {
				case HotspotDrawMode.Filled: cmbDrawMode.SelectedItem = ClientShell.getLanguagePhrase("Hotspot Drawn Filled in"); break;
				case HotspotDrawMode.OutLine: cmbDrawMode.SelectedItem = ClientShell.getLanguagePhrase("Hotspot Outline only Drawn"); break;
				case HotspotDrawMode.None: cmbDrawMode.SelectedItem = ClientShell.getLanguagePhrase("Hotspot Invisible"); break;
			}
			cmbDrawMode.SelectedValueChanged += new EventHandler(cmbDrawMode_SelectedValueChanged);
			btnMaxChoices.Click += new EventHandler(btnMaxChoices_Click);
			numMaxChoices.ValueChanged += new EventHandler(numMaxChoices_ValueChanged);
			// These positions replace the designer's: the label sits 8 pixels right of the combo,
			// the button and numeric box follow 3 pixels apart, all at y = 8.
			labChoices.Location = new System.Drawing.Point(cmbDrawMode.Right + 8, 8);
			labChoices.Text = ClientShell.getLanguagePhrase("Max Selections") + "=";
			btnMaxChoices.Location = new System.Drawing.Point(labChoices.Right + 3, 8);
			numMaxChoices.Location = new System.Drawing.Point(btnMaxChoices.Right + 3, 8);

			// Thanks to the check at the end of setupChoiceButtons, this pass through it does not
			// validate or save, because the value already equals MaxToSelect.
			setupChoiceButtons(((examdata.client.examProperties.answers.MultiChoice)_answer).MaxToSelect);

			this.VisibleChanged += new EventHandler(EditPanelHotSpotFinal3_VisibleChanged);
		}

        void EditPanelHotSpotFinal3_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Select the Correct HotSpot(s), and how to mark them.") + "\r\n" + ClientShell.getLanguagePhrase("Select how to display the HotSpots (Invisible, Outline or Filled In)"));
            }
            // Runs on both show and hide, so the control is in correct-answer selection only while
            // this panel is visible.
            _ctrl.selectCorrectAnswers(Visible);
        }

        private void cmbDrawMode_SelectedValueChanged(object sender, EventArgs e)
        {
            // The combo text is matched against the same localized phrases init added; text that
            // matches none leaves the mode unchanged, but the answer is still saved.
            string strItem = ((DevComponents.DotNetBar.Controls.ComboBoxEx)sender).Text;
            if (strItem == ClientShell.getLanguagePhrase("Hotspot Drawn Filled in"))
            {
                _answer.hotSpotMode = HotspotDrawMode.Filled;
            }
            else if (strItem == ClientShell.getLanguagePhrase("Hotspot Outline only Drawn"))
            {
                _answer.hotSpotMode = HotspotDrawMode.OutLine;
            }
            else if (strItem == ClientShell.getLanguagePhrase("Hotspot Invisible"))
            {
                _answer.hotSpotMode = HotspotDrawMode.None;
            }
            saveAndReDisplayAnswer();
        }

        /// <summary>
        /// Example: with a limit of 3, a click stores 3 in prevSelection and sets the limit to 0
        /// (unlimited); a second click calls setupChoiceButtons(3), which checks 3 against the
        /// correct answers again.
        /// </summary>
        private void btnMaxChoices_Click(object sender, EventArgs e)
        {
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

        /// <summary>
        /// Updates the button text, the numeric box state and ChoiceState for the given limit (0
        /// means unlimited), then validates and saves only if the limit has changed.
        /// </summary>
        void setupChoiceButtons(int value)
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
                numMaxChoices.Value = value;
                progSetting = false;
            }
            // the following small 'if' check stops the 'automatically' kicking in after initialising the controls, and
            // only kicks in if the values are really different.
            if (_answer.MaxToSelect != value)
            {
                validateMaxChoices(value);
            }
        }

        /// <summary>
        /// Runs only for user edits; unlimited is chosen with the button, so a spinner value of 0
        /// or less is undone by restoring the stored limit.
        /// </summary>
        private void numMaxChoices_ValueChanged(object sender, EventArgs e)
        {
            if (!progSetting)
            {
                int newMaxChoices = (int)numMaxChoices.Value;
                if (newMaxChoices > 0)
                {
                    if (_answer.MaxToSelect != newMaxChoices)
                    {
                        validateMaxChoices(newMaxChoices);
                        // Unlike setupChoiceButtons, this path also redisplays the answer after
                        // saving.
                        saveAndReDisplayAnswer();
                    }
                }
                else
                {
                    // set the value back
                    progSetting = true;
                    numMaxChoices.Value = _answer.MaxToSelect;
                    progSetting = false;
                }
            }
        }

        /// <summary>
        /// Example: with 3 correct answers and a new limit of 2, Yes raises the limit to 3 and
        /// shows 3 in the box; No clears the correct answers, redisplays, and stores 2.
        /// </summary>
        void validateMaxChoices(int newMaxChoices)
        {
            if (newMaxChoices == 0) //unlimited
            {
                _answer.MaxToSelect = newMaxChoices;
                SaveOnly();
            }
            else
            {
                // Test new Max first!
                if (_answer.correctCount > newMaxChoices)
                {
                    if (DevComponents.DotNetBar.MessageBoxEx.Show(this,
                                                                    ClientShell.getLanguagePhrase("Set the maximum selections to the number of correct answers currently displayed?") + "\r\n" +
                                                                    ClientShell.getLanguagePhrase("Clicking 'No' will clear Current Correct Answers."),
                                                                    ClientShell.getLanguagePhrase("To Many Selections"),
                                                                    MessageBoxButtons.YesNo)
                                         == DialogResult.Yes)
                    {
                        // set the display value in case we haven't come from this path
                        // stops the control trying to kick in again.
                        progSetting = true;
                        numMaxChoices.Value = _answer.correctCount;
                        _answer.MaxToSelect = _answer.correctCount;
                        progSetting = false;
                        SaveOnly();
                        return;
                    }
                    _answer.ClearCorrectAnswers();
                    redisplayAnswer();
                }
                // The box is written under progSetting so that the ValueChanged handler does not
                // run the validation again.
                progSetting = true;
                _answer.MaxToSelect = newMaxChoices;
                numMaxChoices.Value = newMaxChoices;
                progSetting = false;
                SaveOnly();
            }
        }
        #region Component Designer generated code
        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            // Only managed components are disposed, and only when called from Dispose rather than
            // a finalizer.
            if( disposing )
            {
                if(components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.cmbDrawMode = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.editPanelGenericMark1 = new EditPanelGenericMark();
            this.numMaxChoices = new System.Windows.Forms.NumericUpDown();
            this.labChoices = new System.Windows.Forms.Label();
            this.btnMaxChoices = new DevComponents.DotNetBar.ButtonX();
            ((System.ComponentModel.ISupportInitialize)(this.numMaxChoices)).BeginInit();
            this.SuspendLayout();
            // 
            // cmbDrawMode
            // 
            this.cmbDrawMode.DisplayMember = "Text";
            this.cmbDrawMode.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmbDrawMode.DropDownWidth = 200;
            this.cmbDrawMode.FormattingEnabled = true;
            this.cmbDrawMode.ItemHeight = 13;
            this.cmbDrawMode.Location = new System.Drawing.Point(8, 8);
            this.cmbDrawMode.Name = "cmbDrawMode";
            this.cmbDrawMode.Size = new System.Drawing.Size(200, 19);
            this.cmbDrawMode.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cmbDrawMode.TabIndex = 4;
            // 
            // editPanelGenericMark1
            // 
            this.editPanelGenericMark1.AutoSize = true;
            this.editPanelGenericMark1.Location = new System.Drawing.Point(8, 34);
            this.editPanelGenericMark1.MinimumSize = new System.Drawing.Size(302, 62);
            this.editPanelGenericMark1.Name = "editPanelGenericMark1";
            this.editPanelGenericMark1.Size = new System.Drawing.Size(327, 64);
            this.editPanelGenericMark1.TabIndex = 5;
            // 
            // numMaxChoices
            // 
            this.numMaxChoices.Enabled = false;
            this.numMaxChoices.Location = new System.Drawing.Point(440, 8);
            this.numMaxChoices.Name = "numMaxChoices";
            this.numMaxChoices.Size = new System.Drawing.Size(39, 20);
            this.numMaxChoices.TabIndex = 20;
            // 
            // labChoices
            // 
            this.labChoices.AutoSize = true;
            this.labChoices.Location = new System.Drawing.Point(214, 10);
            this.labChoices.Name = "labChoices";
            this.labChoices.Size = new System.Drawing.Size(68, 13);
            this.labChoices.TabIndex = 22;
            this.labChoices.Text = "Max Choices";
            // 
            // btnMaxChoices
            // 
            this.btnMaxChoices.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnMaxChoices.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnMaxChoices.Location = new System.Drawing.Point(319, 8);
            this.btnMaxChoices.Name = "btnMaxChoices";
            this.btnMaxChoices.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.btnMaxChoices.Size = new System.Drawing.Size(115, 20);
            this.btnMaxChoices.TabIndex = 21;
            this.btnMaxChoices.Text = "Unlimited Choices";
            // 
            // EditPanelHotSpotFinal
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.numMaxChoices);
            this.Controls.Add(this.labChoices);
            this.Controls.Add(this.btnMaxChoices);
            this.Controls.Add(this.editPanelGenericMark1);
            this.Controls.Add(this.cmbDrawMode);
            this.Name = "EditPanelHotSpotFinal";
            this.Size = new System.Drawing.Size(534, 113);
            ((System.ComponentModel.ISupportInitialize)(this.numMaxChoices)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
    }
}
