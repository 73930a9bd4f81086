/*
 * An editable question view. It hides the read-only question label and shows a multiline text box
 * instead; each edit in the box is written to the question and stored right away. Display sizes
 * the text panel to leave room for an attachment button and loads the text while progchange is
 * set. It then queues getAttachlistThreaded on the thread pool. DisplayAttach may arrive on
 * another thread, so it moves itself onto the UI thread and then lays out, shows and enables the
 * file button. The file button turns the file display's edit mode on and off, and the file
 * display's refresh event stores the question and redraws.
 */
using DevComponents.DotNetBar.Controls;
using ClientExam;
using examdata;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;
using System.Collections.Generic;
using ClientExam.Properties;
using examlib.UserControls;
using examdata.client.examProperties;
using DevComponents.DotNetBar;

namespace ClientExam.QuestionEditors.QuestionUI
{
	public class EQuestionDisplay : QuestionDisplay
	{
		/// <summary>
		/// Set while code fills the text box, so that textbox_TextChanged does not write the text
		/// back or store it.
		/// </summary>
		private bool progchange;
		private System.ComponentModel.IContainer components;
		private DevComponents.DotNetBar.Controls.TextBoxX txtEditText;

    public EQuestionDisplay()
    {
      InitializeComponent();
      // Reading Handle creates the window handle, so InvokeRequired and BeginInvoke in
      // DisplayAttach work for calls from pool threads.
      System.IntPtr handle = Handle;		// needed for ThreadPool to work.

      this.DoubleBuffered = true;			// to stop flickering

      this.txtEditText.Font = QuestionTextLabel.Font;
      this.txtEditText.ForeColor = Theme.ForeColour;
      this.txtEditText.WatermarkText = ClientShell.getLanguagePhrase("Enter Question Text Here");
      this.txtEditText.TextChanged += new System.EventHandler(this.textbox_TextChanged);
    }

		private void textbox_TextChanged(object sender, System.EventArgs e)
		{
			if (!progchange)
			{
				// Every text change, including each keystroke, updates the question text and calls
				// the store update.
				this.QuestionToDisplay.questionDetail.text = this.txtEditText.Text;
				// Update the server of the change 
				QuestionToDisplay.updateMeInStore();
			}
		}

		public override void Display()
		{
			if (QuestionToDisplay != null) 
			{
        hideFileControl();
				bool hasAttach = false;

        // Size it
        this.questionPanel.Dock = DockStyle.Fill;

				// With attachments, the file button stays disabled and shows an hourglass until
				// DisplayAttach gets the list.
				if (QuestionToDisplay.questionDetail.getNumOfAttachments() > 0) 
				{
					hasAttach = true;
          btnFile.Enabled = false;
          btnFile.Image = btnFile.Image = Resources.Hourglass;
				}

        int buttonWidth = this.getButtonWidth(hasAttach);

        this.questionPanel.Dock = DockStyle.Fill;
        // The text panel's width leaves 8 px plus the button width; its height leaves 8 px at the
        // top and bottom.
        this.pnlQuestionTxt.Size = new Size(this.questionPanel.Width - 8 - buttonWidth, this.questionPanel.Height - 2 * 8);

				progchange = true;
				this.txtEditText.Text = this.QuestionToDisplay.questionDetail.text;
				progchange = false;

        // Arrange layout using VS designer as guide for offsets
        int questionTop = 8;

        if (hasAttach)
        {
          btnFile.Location = new Point(this.questionPanel.Width - buttonWidth + 8, questionTop);
          questionTop += btnFile.Size.Height + 8;
        }
        else
        {
          // With no attachments, the file button's checked state is cleared.
          btnFileChecked = false;
        }

        this.pnlQuestionTxt.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
        this.pnlQuestionTxt.Location = new Point(8, 8);

        if (hasAttach)
          btnFile.Visible = true;		// show it, very last

        System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(getAttachlistThreaded));
			}
			else
				QuestionTextLabel.Text = string.Empty;
		}

    protected override void DisplayAttach(List<AttachmentItem> listAttach)
    {
      // Since this is a Delegated method, it might have come from another thread
      if (this.InvokeRequired)
        this.BeginInvoke(new delDisplayAttach(DisplayAttach), new object[] { listAttach });
      else
      {
        // The control may be disposed before the queued call runs.
        if (!this.IsDisposed)
        {
          bool hasAttach = false;
          bool attachReady = false;

          // An empty list leaves the button hidden and disabled and lays out the panel with
          // getButtonWidth(false).
          if (listAttach.Count > 0)
          {
            hasAttach = true;
            attachReady = true;
            this.btnFile.Image = Resources.attachment;
          }

          int buttonWidth = this.getButtonWidth(hasAttach);

          // Size it
          this.questionPanel.Dock = DockStyle.Fill;
          this.pnlQuestionTxt.Size = new Size(this.questionPanel.Width - 8 - buttonWidth, this.questionPanel.Height - 2 * 8);

          progchange = true;
          this.txtEditText.Text = this.QuestionToDisplay.questionDetail.text;
          progchange = false;

          // Arrange layout using VS designer as guide for offsets
          int questionTop = 8;

          if (hasAttach)
          {
            btnFile.Location = new Point(this.questionPanel.Width - buttonWidth + 8, questionTop);
            questionTop += btnFile.Size.Height + 8;
          }
          else
          {
            btnFileChecked = false;
          }

          this.pnlQuestionTxt.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
          this.pnlQuestionTxt.Location = new Point(8, 8);

          if (hasAttach)
            btnFile.Visible = true;		// show it, very last
          else
            btnFile.Visible = false;

          if (attachReady)
            btnFile.Enabled = true;
          else
            btnFile.Enabled = false;
        }
      }
    }

    #region Commands

    protected override void btnFile_MouseUp(object sender, MouseEventArgs e)
    {
      // If the button is unchecked, the file display enters edit mode and its refresh is hooked.
      // Otherwise the hook is removed (only while the display is visible) and edit mode is turned
      // off. Either way, the base handler runs afterwards.
      if (!btnFileChecked)
      {
        this.fileDisplay.setInEdit(true);
        this.fileDisplay.refreshDisplay += new System.EventHandler(this.fileDisplay_refreshDisplay);
      }
      else
      {
        if (this.fileDisplay.Visible)
          this.fileDisplay.refreshDisplay -= new System.EventHandler(this.fileDisplay_refreshDisplay);

        this.fileDisplay.setInEdit(false);
      }
      
      base.btnFile_MouseUp(sender, e);

    }

    private void fileDisplay_refreshDisplay(object sender, System.EventArgs e)
    {
      this.ItemUpdate();
    }

    /// <summary>
    /// The question is stored first and then redrawn, so the view shows the stored state.
    /// </summary>
    private void ItemUpdate()
    {
      this.QuestionToDisplay.updateMeInStore();
      this.Display();
    }

    #endregion

    #region Dispose

    /// <summary> 
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        if (components != null)
        {
          components.Dispose();
        }

      }
      base.Dispose(disposing);
    }
    #endregion

    #region Windows Form Designer generated code
    /// <summary> 
    /// Required method for Designer support - do not modify 
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      this.txtEditText = new DevComponents.DotNetBar.Controls.TextBoxX();
      this.questionPanel.SuspendLayout();
      this.pnlQuestionTxt.SuspendLayout();
      this.SuspendLayout();
      // 
      // QuestionTextLabel
      // 
      this.QuestionTextLabel.Enabled = false;
      this.QuestionTextLabel.Visible = false;
      // 
      // pnlQuestionTxt
      // 
      this.pnlQuestionTxt.Controls.Add(this.txtEditText);
      this.pnlQuestionTxt.Controls.SetChildIndex(this.QuestionTextLabel, 0);
      this.pnlQuestionTxt.Controls.SetChildIndex(this.txtEditText, 0);
      // 
      // txtEditText
      // 
      this.txtEditText.AcceptsReturn = true;
      this.txtEditText.AcceptsTab = true;
      this.txtEditText.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend;
      this.txtEditText.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.AllSystemSources;
      // 
      // 
      // 
      this.txtEditText.Border.Class = "TextBoxBorder";
      this.txtEditText.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      this.txtEditText.Dock = System.Windows.Forms.DockStyle.Fill;
      this.txtEditText.Location = new System.Drawing.Point(0, 0);
      this.txtEditText.Multiline = true;
      this.txtEditText.Name = "txtEditText";
      this.txtEditText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
      this.txtEditText.Size = new System.Drawing.Size(200, 100);
      this.txtEditText.TabIndex = 0;
      this.txtEditText.WatermarkBehavior = DevComponents.DotNetBar.eWatermarkBehavior.HideNonEmpty;
      // 
      // EQuestionDisplay
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.Name = "EQuestionDisplay";
      this.questionPanel.ResumeLayout(false);
      this.questionPanel.PerformLayout();
      this.pnlQuestionTxt.ResumeLayout(false);
      this.ResumeLayout(false);

    }
    #endregion
  }
}
