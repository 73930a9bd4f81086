/*
 * Shows the user's current ordering of an OrderRank answer as a vertical stack of check-box
 * buttons that the user reorders by dragging. DisplayControl builds one button per user position
 * and tags it with that position; dragging over another button shifts the dragged content there
 * one adjacent swap at a time, and each swap is mirrored in the answer's user order. A snapshot of
 * the user order is taken when a drag starts. DragLeave writes that snapshot back, and a drop
 * keeps the new order unless answers are locked. dragIcon, CurrUserArray and AnswerRenderings
 * carry this state between the drag handlers.
 */
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using ClientExam;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using examlib.Usercontrols;

namespace examlib.UserControls.OrderRankUI
{
    //base struct with vertical drag events.
    public class OrderRankCtrl : CustomUserControl
    {
        /// <summary>
        /// Set only when a question whose answerDetail is an OrderRank arrives, so the layout and
        /// drag code assume it is non-null.
        /// </summary>
        protected OrderRank _answer;  //a reference to the answer options;
        /// <summary>
        /// The button the current drag started from; null when no drag is under way, and compared
        /// with the hovered button so a button is never moved onto itself.
        /// </summary>
        CheckBox dragIcon;
        /// <summary>
        /// Copy of the user order taken when a drag starts, written back to the answer when the
        /// drag leaves a button or is dropped while answers are locked.
        /// </summary>
        protected int[] CurrUserArray;
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Buttons in display order; each button's Tag equals its index here, which moveButton
        /// relies on.
        /// </summary>
        protected List<CheckBox> AnswerRenderings = new List<CheckBox>();

        public OrderRankCtrl()
        {
            InitializeComponent();
        }



        internal override string HowToStr()
        {
            return ClientShell.getLanguagePhrase("Drag an item to re-order.");
        }
        internal override void OnScroll(object sender, ScrollEventArgs e)
        {
            ;
        }

        protected override void setQuestionToDisplay(Question value)
        {
            // A null question, or one whose answer is not an OrderRank, is ignored, and the
            // previous question stays displayed.
            if (value != null)
            {
                if (value.answerDetail is OrderRank)
                {
                    _question = value;
                    _answer = _question.answerDetail as OrderRank;
                    UpdateLayout();
                    Display();
                }
            }
        }


        protected override void UpdateLayoutControl()
        {
            Object o = QuestionToDisplay;
        }

        protected CheckBox setupDragButton()
        {
            // AutoCheck off keeps a click from toggling the check state, so the button acts only
            // as a drag handle; AllowDrop lets it raise the drag events that perform the
            // reordering.
            CheckBox b = DrawingUtils.createChkButton(Theme.OrderDefaultBackColor);
            b.UseMnemonic = false;
            b.AutoCheck = false;
            b.TextAlign = ContentAlignment.MiddleLeft;
            b.AllowDrop = true;
            b.Font = new Font(b.Font, FontStyle.Bold);
            return b;
        }



        //calculates the minimum screen area to display
        public override void calcMinSize()
        {
            // Each button takes its height plus an 8 px gap, with 8 px margins; for example, 3
            // answers with 200x30 buttons give 216 x (38*3+8) = 216x122.
            Size size = new Size(0, 0);
            if (_answer.AnswerCount > 0)
            {
                size.Width = StaticValues.orderButSize.Width + 8 + 8;
                size.Height = (StaticValues.orderButSize.Height + 8) * _answer.AnswerCount + 8;
            }
            // An image ID of uint.MaxValue skips this check; otherwise width and height are each
            // raised separately to the background image's size.
            if (_answer.getBackgroundImageID() != uint.MaxValue)
            {
                Size imsize = _answer.getBackgroundImage().Size;
                if (imsize.Width > size.Width)
                {
                    size = new Size(imsize.Width, size.Height);
                }
                if (imsize.Height > size.Height)
                {
                    size = new Size(size.Width, imsize.Height);
                }
            }
            _answer.MinSize = size;
        }


        protected override void DisplayControl()
        {
            BackColor = _answer.BackColor;
            Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
            SuspendLayout();
            Controls.Clear();
            AnswerRenderings.Clear();
            // Buttons start at (25,10) and stack downward, each placed 8 px below the one before
            // it.
            int left = 25;
            int top = 10;
            int count = 0;
            if (this != null)
            {
                _answer.RandomizeUser();
            }

            for (int ans = 0; ans < _answer.UserCount; ans++)
            {
                CheckBox but = setupDragButton();
                but.ForeColor = _answer.ForeColor;
                but.BackColor = _answer.BackColor;
                // Position ans is mapped through the user order to an answer item, so the buttons
                // appear in the user's current order rather than in the answer's stored order.
                Item item = _answer.getAnswer(_answer.getUserAns(ans));
                string answerTxt = item.Text;
                // An empty answer text leaves the button's default text in place.
                if (!string.IsNullOrEmpty(answerTxt))
                {
                    but.Text = answerTxt;
                }

                but.Location = new Point(left, top);
                but.Size = StaticValues.orderButSize;
                but.Visible = true;
                // The Tag holds the display position that moveButton uses as an index into
                // AnswerRenderings.
                but.Tag = count;
                // The image is loaded on a thread-pool thread, so the button can show without it
                // at first.
                ThreadPool.QueueUserWorkItem(new WaitCallback(DrawingUtils.SetDisplayImageThreaded), new Object[] { item.ImageID, but, item.MassStore });

                Controls.Add(but);
                AnswerRenderings.Add(but);
                but.MouseDown += GeneralDoDrag;
                but.DragEnter += GeneralDragEnter;
                but.DragLeave += myBut_DragLeave;
                but.DragDrop += GeneralDragDrop;
                top += but.Height + 8;
                count++;
            }
            if (AnswerRenderings.Count > 0)
            {
                CheckBox last = AnswerRenderings[AnswerRenderings.Count - 1];
                // The control is sized to enclose the last button plus 2 px, then grown to fit any
                // background image.
                Size = new Size(last.Right + 2, last.Bottom + 2);
                if (_answer.getBackgroundImage() != null)
                {
                    Size backgroundsize = _answer.getBackgroundImage().Size;
                    if (Size.Width < backgroundsize.Width)
                    {
                        Width = backgroundsize.Width;
                    }
                    if (Size.Height < backgroundsize.Height)
                    {
                        Height = backgroundsize.Height;
                    }
                }
            }


            ResumeLayout();
            OnLayoutAnswerControl(new object(), EventArgs.Empty);
        }
        #region Drag and drop code

        protected virtual void GeneralDoDrag(object sender, MouseEventArgs e)
        {
            dragIcon = sender as CheckBox;
            if (dragIcon != null)
            {
                // DoDragDrop blocks until the drag ends, so the saved cursor is restored only
                // after the drop or cancel.
                Cursor curs = this.Cursor;
                this.Cursor = Cursors.NoMoveVert;
                // Snapshot taken before any hover moves, so the order at drag start can be put
                // back.
                CurrUserArray = _answer.getUserFullArray();
                dragIcon.DoDragDrop("", DragDropEffects.Move);
                this.Cursor = curs;
            }
        }

        protected void GeneralDragEnter(object sender, DragEventArgs e)
        {
            // Setting Move is needed for a drop to be accepted on this button.
            e.Effect = DragDropEffects.Move;
            Highlight(sender, true);
            CheckBox but = sender as CheckBox;
            if (but != null && dragIcon != null && dragIcon != but)
            {
                // Moves the dragged content to the hovered position; for example, dragging from 0
                // onto 2 shifts it to position 2 and moves items 1 and 2 up by one.
                moveButton((int)dragIcon.Tag, (int)but.Tag);
            }
        }

        protected virtual void myBut_DragLeave(object sender, EventArgs e)
        {
            Highlight(dragIcon, false);
            Highlight(sender, false);
            if (CurrUserArray != null)
            {
                // Leaving a button puts the order from drag start back and redraws, undoing any
                // swaps shown during the hover.
                _answer.setUserArray(CurrUserArray);
                Display();
            }
        }

        protected virtual void GeneralDragDrop(object sender, DragEventArgs e)
        {
            // When answers are locked, the drop puts the snapshot back, so a locked answer keeps
            // its order; otherwise the hovered order stays.
            if (LockedNoMoreAnswers)
                if (CurrUserArray != null)
                {
                    _answer.setUserArray(CurrUserArray);
                }
            CheckBox but = sender as CheckBox;
            if (but != null)
            {
                Highlight(but, false);
                Highlight(dragIcon, false);
                // Clearing dragIcon ends the drag, so later DragEnter events move nothing.
                dragIcon = null;
                Display();
            }
        }

        private void Highlight(object sender, bool selected)
        {
            if (selected)
            {
                CheckBox setIt = sender as CheckBox;
                if (setIt != null)
                {
                    setIt.BackColor = Theme.OrderSelectedColor;
                }
            }
            else
            {
                CheckBox setIt = sender as CheckBox;
                if (setIt != null)
                {
                    setIt.BackColor = Theme.OrderDefaultBackColor;
                }
            }
        }

        //manipulates the renderings and their text and images
        private void moveButton(int from, int to)
        {
            // Out-of-range or equal positions are ignored, so a stale Tag cannot index past the
            // list.
            if (from == to || from < 0 || to < 0 || from > AnswerRenderings.Count - 1 || to > AnswerRenderings.Count - 1)
            {
                return;
            }
            if (from < to)
            {
                // Walks the content one step at a time through adjacent pairs, updating the
                // buttons and the answer order at each step so the two stay in the same order.
                for (int i = from; i < to; i++)
                {
                    swapButtons(AnswerRenderings[i], AnswerRenderings[i + 1]);
                    moveButtonIndexes(i, i + 1);
                }
            }
            else  // must be from > to because of given test above.
            {
                for (int i = from; i > to; i--)
                {
                    swapButtons(AnswerRenderings[i], AnswerRenderings[i - 1]);
                    moveButtonIndexes(i, i - 1);
                }
            }
        }

        /// <summary>
        /// Virtual so derived controls can change how each adjacent swap updates the answer.
        /// </summary>
        protected virtual void moveButtonIndexes(int i, int j)
        {
            _answer.swapUserAnswers(i, j);
        }

        /// <summary>
        /// Only the image and the text move between the two buttons; the buttons stay in place, so
        /// each Tag still matches its position.
        /// </summary>
        private void swapButtons(CheckBox leftBut, CheckBox rightBut)
        {
            // use a similar move as image data when only one has an image etc.
            if (rightBut.BackgroundImage != null)
            {
                if (leftBut.BackgroundImage != null)
                {
                    Image temp = rightBut.BackgroundImage;
                    rightBut.BackgroundImage = leftBut.BackgroundImage;
                    leftBut.BackgroundImage = temp;
                }
                else
                {
                    leftBut.BackgroundImage = rightBut.BackgroundImage;
                    rightBut.BackgroundImage = null;
                }
            }
            else
            {
                if (leftBut.BackgroundImage != null)
                {
                    rightBut.BackgroundImage = leftBut.BackgroundImage;
                    leftBut.BackgroundImage = null;
                }
            }

            //now the text
            if (rightBut.Text != null)
            {
                if (leftBut.Text != null)
                {
                    string temp = rightBut.Text;
                    rightBut.Text = leftBut.Text;
                    leftBut.Text = temp;
                }
                else
                {
                    leftBut.Text = rightBut.Text;
                    rightBut.Text = null;
                }
            }
            else
            {
                if (leftBut.Text != null)
                {
                    rightBut.Text = leftBut.Text;
                    leftBut.Text = null;
                }
            }
        }
        #endregion
        protected override void ControlShutDown()
        {
            // Each button is detached and disposed before the list is cleared.
            foreach (Control c in AnswerRenderings)
            {
                this.Controls.Remove(c);
                c.Dispose();
            }
            AnswerRenderings.Clear();
        }
        internal override void lockDisplayforMarking(bool lockDisplay)
        {
            // Disabling the control blocks all mouse and drag input while the answer is locked for
            // marking.
            Enabled = !lockDisplay;
        }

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
            this.SuspendLayout();
            // 
            // OrderRankCtrl
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.Name = "OrderRankCtrl";
            this.Size = new System.Drawing.Size(327, 257);
            this.ResumeLayout(false);
        }
    }
}
