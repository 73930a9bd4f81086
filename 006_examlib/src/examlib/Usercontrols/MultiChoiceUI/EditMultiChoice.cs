/*
 * Shows a multiple-choice answer in edit mode: it reuses the base control's column of checkboxes
 * but makes them record correct answers or change the answer order instead of taking a user's
 * answer. ViewOnly picks one mode (order, correct or neither), and the DisplayControl override
 * then wires that mode's handlers onto the freshly built checkboxes. In correct-answer mode a
 * click toggles the index in the answer's correct set. In order mode a drag from one box onto
 * another shifts that answer through adjacent swaps, then the control is rebuilt. Both modes save
 * the answer with updateMeInStore after each change.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using examdata;
using examdata.client.examProperties.answers;
using examlib.Usercontrols;
using ClientExam.QuestionWizard.ChoiceEditPanels;
using ClientExam.QuestionWizard;
using ClientExam;
using examdata.client.examProperties;


namespace examlib.UserControls.MultiChoiceUI
{
    public class EditMultiChoice : MultiChoiceCtrl, IEditMode
    {
        /// <summary>
        /// Order mode: when true, DisplayControl attaches the drag-and-drop handlers to each
        /// checkbox.
        /// </summary>
        bool reorder = false;
        /// <summary>
        /// Correct-answer mode: when true, DisplayControl attaches chk_Click so clicks toggle
        /// correct answers; ViewOnly makes this and reorder mutually exclusive.
        /// </summary>
        bool recordCorrectAnswers = false;
        /// <summary>
        /// The checkbox where the current drag started; set on mouse down and cleared on mouse up
        /// or drop.
        /// </summary>
        CheckBox dragIcon;

        public EditMultiChoice() : base()
        {

        }

        /// <summary>
        /// Builds the four edit panels for this answer; the correct-answer panel is created
        /// separately because it is set up through init rather than its constructor.
        /// </summary>
        SuperEditPanel[] IEditMode.GetEditPanels()
        {
            EditPanelChoiceCorrect chPanel = new EditPanelChoiceCorrect();
            chPanel.init(_answer, this);
              return new SuperEditPanel[]{
                     new EditPanelChoiceChoices(_answer, this),
                    new EditPanelChoiceOrder(_answer, this),
                chPanel,
                new EditPanelGenericBackImg(_answer, this)
            };
        }

        public override void showPanelForBackground()
        {
            ViewOnly(AnswerView.None);
        }

        /// <summary>
        /// Resets both mode flags, so any value other than Order or Correct (such as None) leaves a
        /// plain preview, then redraws through Display.
        /// </summary>
        internal void ViewOnly(AnswerView val)
        {
            reorder = false;
            recordCorrectAnswers = false;
            switch (val)
            {
                case AnswerView.Order:
                    reorder = true;
                    break;
                case AnswerView.Correct:
                    recordCorrectAnswers = true;
                    break;

            }
            Display();
        }
        /// <summary>
        /// Overridden so that DisplayControl setting Checked on correct answers does not run the
        /// base canCheckBox logic and change the user's answers.
        /// </summary>
        protected override void Checkbox_CheckStateChanged(object sender, EventArgs e)
        {
            //don't do anything on edit pages
        }


        /// <summary>
        /// The base call disposes and recreates every checkbox, so the handlers below are attached
        /// to new controls on each redraw and are never doubled.
        /// </summary>
        protected override void DisplayControl()
        {
            base.DisplayControl();

            foreach (CheckBox chk in displayedChkBox)
            {

                // AutoCheck off means a click does not toggle the box by itself; chk_Click sets
                // Checked explicitly from the answer's state.
                chk.AutoCheck = false;

                if (recordCorrectAnswers)
                {
                    chk.Click += new EventHandler(chk_Click);
                }
                // Tag holds the answer index the base control gave the box, so correct answers
                // show ticked in every mode.
                if (_answer.isCorrect((int)chk.Tag))
                {
                    chk.Checked = true;
                    setCheckBoxImage(chk);
                }
                if (reorder)
                {
                    chk.AllowDrop = true;
                    chk.MouseDown += new MouseEventHandler(GeneralDoDrag);
                    chk.MouseUp += new MouseEventHandler(GeneralCancelDrag);
                    chk.DragEnter += new DragEventHandler(GeneralDragEnter);
                    chk.DragLeave += new EventHandler(myBut_DragLeave);
                    chk.DragDrop += new DragEventHandler(GeneralDragDrop);
                }
            }

            OnLayoutAnswerControl(new object(), EventArgs.Empty);
        }

        /// <summary>
        /// Toggles the clicked index in the correct-answer set; if addCorrectAnswer refuses the
        /// index, the box stays unchecked, and the image is refreshed and the answer saved either
        /// way.
        /// </summary>
        private void chk_Click(object sender, EventArgs e)
        {
            CheckBox chk = sender as CheckBox;
            int i = (int)chk.Tag;
            if (_answer.CorrectAnswersContains(i))
            {
                _answer.removeCorrectAnswer(i);
                chk.Checked = false;
            }
            else
            {
                if (_answer.addCorrectAnswer(i))
                {
                    chk.Checked = true;
                }
            }
            setCheckBoxImage(chk);
            _answer.updateMeInStore();
        }

        /// <summary>
        /// Runs on mouse down; DoDragDrop is modal in Windows Forms, so the cursor is restored only
        /// once the drag has finished. The drag data is not read anywhere, since the source box is
        /// held in dragIcon.
        /// </summary>
        protected void GeneralDoDrag(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            dragIcon = sender as CheckBox;
            if (dragIcon != null)
            {
                Cursor curs = this.Cursor;
                this.Cursor = Cursors.NoMoveVert;
                dragIcon.DoDragDrop("", DragDropEffects.Move);
                this.Cursor = curs;
            }
        }
        /// <summary>
        /// Runs on mouse up and clears highlights on both boxes; Highlight ignores anything that is
        /// not a CheckBox, including null.
        /// </summary>
        protected void GeneralCancelDrag(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            //button shoud not be null but just incase
            Highlight(dragIcon, false);
            dragIcon = null;
            Highlight(sender, false);
        }

        protected void GeneralDragEnter(object sender, System.Windows.Forms.DragEventArgs e)
        {
            e.Effect = DragDropEffects.Move;
            Highlight(sender, true);
        }

        protected void myBut_DragLeave(object sender, EventArgs e)
        {
            Highlight(sender, false);
        }

        /// <summary>
        /// Moves the dragged answer to the drop target's position using both boxes' Tag indexes.
        /// </summary>
        protected void GeneralDragDrop(object sender, System.Windows.Forms.DragEventArgs e)
        {
            CheckBox chk = sender as CheckBox;
            if (chk != null)
            {
                moveButton((int)dragIcon.Tag, (int)chk.Tag);
                Highlight(chk, false);
                Highlight(dragIcon, false);
                dragIcon = null;
            }
        }

        /// <summary>
        /// Colours a box as the drop target or restores the normal checkbox colour; non-CheckBox
        /// senders are ignored.
        /// </summary>
        void Highlight(object sender, bool selected)
        {
            if (selected)
            {
                CheckBox myCtrl = sender as CheckBox;
                if (myCtrl != null)
                    myCtrl.BackColor = Theme.OrderSelectedColor;
            }
            else
            {
                CheckBox myButton = sender as CheckBox;
                if (myButton != null)
                    myButton.BackColor = Theme.CheckBoxBackColor;
            }
        }

        /// <summary>
        /// Ignores equal or out-of-range indexes. Otherwise it bubbles the item with adjacent
        /// swaps: from 0 to 2 it swaps 0 with 1, then 1 with 2, so the first answer ends at index 2
        /// and the other two each move up by one.
        /// </summary>
        void moveButton(int from, int to)
        {
            if (from == to || from < 0 || to < 0 || from > displayedChkBox.Count - 1 || to > displayedChkBox.Count - 1)
                return;
            // find out the direction that we are moving to

            if (from < to)
            {
                for (int i = from; i < to; i++)
                {
                    swapButtons(displayedChkBox[i], displayedChkBox[i + 1]);
                    moveButtonIndexes(i, i + 1);
                }
            }

            else
            {
                // move up
                for (int i = from; i > to; i--)
                {
                    swapButtons(displayedChkBox[i], displayedChkBox[i - 1]);
                    moveButtonIndexes(i, i - 1);
                }
            }
            // Rebuilds the checkboxes from the reordered answer data, then saves it.
            DisplayControl();
            _answer.updateMeInStore();
        }

        /// <summary>
        /// Swaps the two answers in the data model; virtual so a subclass can change how the data
        /// is reordered.
        /// </summary>
        protected virtual void moveButtonIndexes(int i, int j)
        {
            _answer.swapAnswers(i, j);
        }

        /// <summary>
        /// Exchanges background image and text between two boxes; when only one side has a value,
        /// it moves across and the other side is left null.
        /// </summary>
        void swapButtons(CheckBox leftBut, CheckBox rightBut)
        {
            if (rightBut.BackgroundImage != null)
            {
                if (leftBut.BackgroundImage != null)
                {
                    Image tempImg = rightBut.BackgroundImage;
                    rightBut.BackgroundImage = leftBut.BackgroundImage;
                    leftBut.BackgroundImage = tempImg;
                }
                else
                {
                    //move image to other side
                    leftBut.BackgroundImage = rightBut.BackgroundImage;
                    rightBut.BackgroundImage = null;
                }
            }
            else
            {
                if (leftBut.BackgroundImage != null)
                {
                    //move image to other side
                    rightBut.BackgroundImage = leftBut.BackgroundImage;
                    leftBut.BackgroundImage = null;
                }

            }

            if (rightBut.Text != null)
            {
                if (leftBut.Text != null)
                {
                    string tempStr = rightBut.Text;
                    rightBut.Text = leftBut.Text;
                    leftBut.Text = tempStr;
                }
                else
                {
                    //move text to other side
                    leftBut.Text = rightBut.Text;
                    rightBut.Text = null;
                }
            }
            else
            {
                if (leftBut.Text != null)
                {
                    //move text to other side
                    rightBut.Text = leftBut.Text;
                    leftBut.Text = null;
                }

            }

        }

    }

}
