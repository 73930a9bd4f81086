/*
 * Wizard panel for marking correct answers: it holds a generic marking sub-panel and, whenever it
 * becomes visible, shows instructions and switches the editor to the correct-answers view. Its
 * model and editor arrive through init rather than the constructor, so they stay null until init
 * is called.
 */
#region

using System;
using System.Windows.Forms;
using ClientExam.QuestionEditors.DragDropUI;
using examdata.client.examProperties.answers;

#endregion

namespace ClientExam.QuestionWizard.DragDropEditPanels
{
    public class EditPanelDragDropCorrect : SuperEditPanel
    {
        private readonly System.ComponentModel.IContainer components;
        private EditDragDropCtrl _ctrl;
        private EditPanelGenericMark editPanelGenericMark1;
        private DragDrop _answer;

        public EditPanelDragDropCorrect()
            :
                base()
        {
            InitializeComponent();
            DoubleBuffered = true;
            // Reading Handle forces the window handle to be created; the value is not used.
            IntPtr v = Handle;
        }

        #region SuperEditPanel

        public override String blurb()
        {
            return ClientShell.getLanguagePhrase("Correct Answers");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase( "Creating Correct Answers" );
        }

        #endregion

        /// <summary>
        /// The visibility handler is attached only here, so it cannot run before _ctrl is set.
        /// </summary>
        public void init(DragDrop answer, EditDragDropCtrl ctrl)
        {
            base.init( answer, ctrl );
            // The marking sub-panel gets the same model and editor as this panel.
            editPanelGenericMark1.init( answer, ctrl );
            _answer = answer;
            _ctrl = ctrl;

            VisibleChanged +=
                new EventHandler( EditPanelDragDropCorrect_VisibleChanged );
        }

        private void EditPanelDragDropCorrect_VisibleChanged( object sender, EventArgs e )
        {
            if ( Visible )
            {
                InfoLabelText( ClientShell.getLanguagePhrase( "Set Correct Answer by-" ) + "\r\n" +
                               ClientShell.getLanguagePhrase( "Dragging an Answer (Black Outline) onto any Result Location (Blue Outline)," ) + "\r\n" +
                               ClientShell.getLanguagePhrase( "To Delete - right click any Result Location (Blue Outline) and click Delete." ) );
                // Limits the editor to the correct-answers view while this step is shown.
                _ctrl.ViewOnly( AnswerView.Correct );
            }
        }

        /// <summary>
        ///     Clean up any resources being used.
        /// </summary>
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
            this.editPanelGenericMark1 = new EditPanelGenericMark();
            this.SuspendLayout();
            // 
            // editPanelGenericMark1
            // 
            this.editPanelGenericMark1.Location = new System.Drawing.Point( 8, 8 );
            this.editPanelGenericMark1.MinimumSize = new System.Drawing.Size( 302, 62 );
            this.editPanelGenericMark1.Name = "editPanelGenericMark1";
            this.editPanelGenericMark1.Size = new System.Drawing.Size( 316, 69 );
            this.editPanelGenericMark1.TabIndex = 0;
            // 
            // EditPanelDragDropCorrect
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF( 6F, 13F );
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add( this.editPanelGenericMark1 );
            this.Name = "EditPanelDragDropCorrect";
            this.Size = new System.Drawing.Size( 353, 100 );
            this.ResumeLayout( false );
        }

        // end class EditPanelDragDropCorrect
    }
}
