/*
 * Lets the author edit an essay's template text: whenever this wizard panel becomes visible, it
 * switches the shared essay control to template view and puts an instruction in the info label.
 * The constructor passes the answer and control to the base init, keeps the control, lays the
 * panel out and creates the window handle, and only then subscribes to VisibleChanged.
 */
using System;

using examlib;
using examdata;
using TaltetraUtils;
using examdata.client.examProperties.answers;

namespace ClientExam.QuestionWizard.EssayEditPanels
{
	public class EditPanelEssayAnswerSkeleten : SuperEditPanel
	{
		private examlib.UserControls.EssayUI.EditEssayCtrl _ctrl;

		private System.ComponentModel.Container components = null;

        public EditPanelEssayAnswerSkeleten(examdata.client.examProperties.answers.Essay answer, examlib.UserControls.EssayUI.EditEssayCtrl ctrl)
		{
			init(answer, ctrl);
			_ctrl = ctrl;
			InitializeComponent();
			// make sure that the ctrl has already been created, else it won't handle the eventraiser as expected
			var s = this.Handle;
			// Subscribing last means the handler can only run once _ctrl is set and the handle
			// exists.
			VisibleChanged += new EventHandler(EditPanelEssayAnswerSkeleten_VisibleChanged);
		}

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Template");
        }
        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Template Setup");
        }

        /// <summary>
        /// Only becoming visible is handled, so hiding the panel leaves the control in template
        /// view until another panel switches it.
        /// </summary>
        private void EditPanelEssayAnswerSkeleten_VisibleChanged(object sender, EventArgs e)
        {
            if (Visible)
            {
                _ctrl.ViewOnly(examlib.UserControls.EssayUI.AnswerView.Template);
                InfoLabelText(ClientShell.getLanguagePhrase("Type in any Template / Starting text."));
            }
        }
        #region Component Designer generated code
        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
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
            this.SuspendLayout();
            // 
            // EditPanelEssayAnswerSkeleten
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "EditPanelEssayAnswerSkeleten";
            this.Size = new System.Drawing.Size(652, 386);
            this.ResumeLayout(false);
        }
        #endregion
    }
}
