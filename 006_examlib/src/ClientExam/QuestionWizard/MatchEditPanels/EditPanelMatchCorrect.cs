/*
 * Edits the rule for correct links in a match question: the most links any one item may take part
 * in. MaxLinks of 0 means unlimited. When the panel becomes visible, it switches the match editor
 * to the correct-links view and sets the button and number box from the answer's MaxLinks. Every
 * new cap passes through validateMaxLinks. That method counts each item's links in the current
 * correct pairs. If a count exceeds the cap, it asks the user either to raise the cap to the
 * highest count or to clear the links. While progSetting is set, the box's ValueChanged handler
 * ignores values the code writes itself.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using examdata.client.examProperties.answers;
using ClientExam.QuestionEditors.MatchUI;
using examdata.client.examProperties;



namespace ClientExam.QuestionWizard.MatchEditPanels
{
	public class EditPanelMatchCorrect : SuperEditPanel
	{
		private Match _answer;
        private EditMatchCtrl _ctrl;
		/// <summary>
		/// UNLIMIT matches MaxLinks 0, and MAXCHOICE matches a positive cap. setupChoiceButtons
		/// keeps ChoiceState in step with the value it shows.
		/// </summary>
		private enum State { UNLIMIT, MAXCHOICE }
		private State ChoiceState;
		/// <summary>
		/// This is the cap restored when leaving unlimited mode. Because it starts at 1, the first
		/// switch away from unlimited gives a cap of 1.
		/// </summary>
		private int prevSelection=1;
		private bool progSetting;

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label lblChoices;
        private DevComponents.DotNetBar.ButtonX btnMaxChoices;
        private System.Windows.Forms.NumericUpDown numMaxChoices;
        private EditPanelGenericMark editPanelGenericMark1;

		public EditPanelMatchCorrect()
		{
            InitializeComponent();

            DoubleBuffered = true;
            // Reading Handle forces the window handle to be created now, before any events arrive.
            IntPtr hWnd = Handle;

            lblChoices.Text = ClientShell.getLanguagePhrase("Max Choices");
        }

		public override string blurb()
		{
			return ClientShell.getLanguagePhrase("Correct Links");
		}

		public override string ToolTipBlurb()
		{
			return ClientShell.getLanguagePhrase("Correct Links Setup");
		}

        /// <summary>
        /// Must run before the panel becomes visible, because the VisibleChanged handler uses _ctrl
        /// and _answer.
        /// </summary>
        public void init(Match answer,EditMatchCtrl ctrl)
		{
			base.init(answer,ctrl);
            editPanelGenericMark1.init(answer, ctrl);
            _ctrl = ctrl;
			_answer = answer;
			btnMaxChoices.Click += new EventHandler(btnMaxChoices_Click);
			numMaxChoices.ValueChanged+=new EventHandler(numMaxChoices_ValueChanged);

			this.VisibleChanged +=new EventHandler(EditPanelMatchCorrect_VisibleChanged);
		}

		private void EditPanelMatchCorrect_VisibleChanged(object sender,EventArgs e)
		{
			if(Visible)
			{
				InfoLabelText(ClientShell.getLanguagePhrase("Drag an item to another to create a correct link,") + "\r\n" +
					ClientShell.getLanguagePhrase("and set the maximum number of links allowed."));

				_ctrl.ViewOnly(AnswerView.Correct);

				setupChoiceButtons(_answer.MaxLinks);
			}
		}

		/// <summary>
		/// Toggles the cap on and off. Example: with MaxLinks 3, a click stores 3 in prevSelection
		/// and switches to unlimited; a second click brings 3 back.
		/// </summary>
		private void btnMaxChoices_Click(object sender,EventArgs e)
		{
			switch(ChoiceState)
			{
				case State.UNLIMIT:
					setupChoiceButtons(prevSelection);
					break;
				case State.MAXCHOICE:
					prevSelection = _answer.MaxLinks;
					setupChoiceButtons(0);
					break;
			}
		}

		/// <summary>
		/// A value of 0 selects unlimited and disables the box. The answer is only validated when
		/// the value differs from MaxLinks, so showing the current value changes nothing.
		/// </summary>
		private void setupChoiceButtons(int value)
		{
			if(value == 0)
			{
				ChoiceState = State.UNLIMIT;
				this.btnMaxChoices.Text = ClientShell.getLanguagePhrase("Unlimited Choices");
				this.numMaxChoices.Enabled = false;
			}
			else
			{
				ChoiceState = State.MAXCHOICE;
				this.btnMaxChoices.Text = ClientShell.getLanguagePhrase("Max Selections") + "=";
				this.numMaxChoices.Enabled = true;
				this.progSetting = true;
				this.numMaxChoices.Value = value;
				this.progSetting = false;
			}

			if(_answer.MaxLinks != value)
			{
				validateMaxLinks(value);
			}
		}

		/// <summary>
		/// A user value of 0 or less is undone by writing MaxLinks back into the box. A new
		/// positive cap is validated and then saved and redisplayed.
		/// </summary>
		private void numMaxChoices_ValueChanged(object sender,EventArgs e)
		{
			if(!progSetting)
			{
				int value = (int)numMaxChoices.Value;
				if(value > 0)
				{
					if(_answer.MaxLinks != value)
					{
						validateMaxLinks(value);
						saveAndReDisplayAnswer();
					}
				}
				else
				{
					this.progSetting = true;
					numMaxChoices.Value = _answer.MaxLinks;
					progSetting = false;
					return;
				}
			}
		}

		/// <summary>
		/// For a positive cap, each pair adds one to the count of its From item and its To item.
		/// Example: pairs (0,1) and (0,2) with cap 1 give item 0 a count of 2, so the prompt
		/// appears.
		/// </summary>
		private void validateMaxLinks(int newMaxLinks)
		{
			if(newMaxLinks == 0)
			{
				_answer.MaxLinks = newMaxLinks;
			}
			else
			{
				bool _correctTheNumber=false;
				// From and To are used directly as indices into this array, so they must be valid
				// indices in Answers.
				int[] numLinks = new int[_answer.Answers.Count];
				for(int i=0;i<numLinks.Length;i++)
				{
					numLinks[i] = 0;
				}

				for(int i=0;i<_answer.CorrectAnswers.Count;i++)
				{
					numLinks[_answer.CorrectAnswers[i].From]++;
					numLinks[_answer.CorrectAnswers[i].To]++;

					// The prompt shows at most once. After a Yes, counting still continues through
					// all pairs so that the true maximum is found.
					if(!_correctTheNumber && (numLinks[_answer.CorrectAnswers[i].From] > newMaxLinks || numLinks[_answer.CorrectAnswers[i].To] > newMaxLinks))
					{
						if(DevComponents.DotNetBar.MessageBoxEx.Show(this,ClientShell.getLanguagePhrase("Set the maximum selections to the highest number of correct Links currently displayed?") + "\r\n" + 
							ClientShell.getLanguagePhrase("Clicking 'No' will clear Current Links."),ClientShell.getLanguagePhrase("Too Many Links!"),MessageBoxButtons.YesNo) == DialogResult.Yes)
						{
							_correctTheNumber = true;
						}
						else
						{
							// On No, all links are cleared and the cap is stored, and the method
							// returns without calling SaveOnly.
							_ctrl.ClearLinks();
							_answer.MaxLinks = newMaxLinks;
							return;
						}
					}
				}

				// The raised cap goes into the box under progSetting and into the answer, and the
				// method returns before SaveOnly. In the example above, the cap would become 2.
				if(_correctTheNumber)
				{
					int numLinksMax=0;
					for(int j=0;j<numLinks.Length;j++)
					{
						if(numLinks[j] > numLinksMax)
							numLinksMax = numLinks[j];
					}

					this.progSetting = true;
					numMaxChoices.Value = numLinksMax;
					_answer.MaxLinks = numLinksMax;
					this.progSetting = false;
					return;
				}


				_answer.MaxLinks = newMaxLinks;
			}

			// Reached only for unlimited or for a cap that every item already fits.
			SaveOnly();
		}

		
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// components is the only container this class disposes itself; the base class handles
			// the rest.
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
        {
            this.lblChoices = new System.Windows.Forms.Label();
            this.btnMaxChoices = new DevComponents.DotNetBar.ButtonX();
            this.numMaxChoices = new System.Windows.Forms.NumericUpDown();
            this.editPanelGenericMark1 = new ClientExam.QuestionWizard.EditPanelGenericMark();
            ((System.ComponentModel.ISupportInitialize)(this.numMaxChoices)).BeginInit();
            this.SuspendLayout();
            // 
            // lblChoices
            // 
            this.lblChoices.AutoSize = true;
            this.lblChoices.Location = new System.Drawing.Point(8, 8);
            this.lblChoices.Name = "lblChoices";
            this.lblChoices.Size = new System.Drawing.Size(68, 13);
            this.lblChoices.TabIndex = 22;
            this.lblChoices.Text = "Max Choices";
            // 
            // btnMaxChoices
            // 
            this.btnMaxChoices.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnMaxChoices.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnMaxChoices.Location = new System.Drawing.Point(125, 8);
            this.btnMaxChoices.Name = "btnMaxChoices";
            this.btnMaxChoices.Size = new System.Drawing.Size(115, 20);
            this.btnMaxChoices.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnMaxChoices.TabIndex = 21;
            this.btnMaxChoices.Text = "Unlimited Choices";
            // 
            // numMaxChoices
            // 
            this.numMaxChoices.Enabled = false;
            this.numMaxChoices.Location = new System.Drawing.Point(248, 8);
            this.numMaxChoices.Name = "numMaxChoices";
            this.numMaxChoices.Size = new System.Drawing.Size(39, 20);
            this.numMaxChoices.TabIndex = 20;
            // 
            // editPanelGenericMark1
            // 
            this.editPanelGenericMark1.AutoSize = true;
            this.editPanelGenericMark1.Location = new System.Drawing.Point(11, 34);
            this.editPanelGenericMark1.MinimumSize = new System.Drawing.Size(302, 62);
            this.editPanelGenericMark1.Name = "editPanelGenericMark1";
            this.editPanelGenericMark1.Size = new System.Drawing.Size(327, 64);
            this.editPanelGenericMark1.TabIndex = 23;
            // 
            // EditPanelMatchCorrect
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.editPanelGenericMark1);
            this.Controls.Add(this.lblChoices);
            this.Controls.Add(this.btnMaxChoices);
            this.Controls.Add(this.numMaxChoices);
            this.Name = "EditPanelMatchCorrect";
            this.Size = new System.Drawing.Size(486, 105);
            ((System.ComponentModel.ISupportInitialize)(this.numMaxChoices)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

		}
		#endregion
	}
}
