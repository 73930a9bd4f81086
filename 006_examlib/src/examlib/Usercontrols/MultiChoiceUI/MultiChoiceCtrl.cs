/*
 * Shows a multiple-choice answer as a vertical column of checkboxes, one per answer item, and
 * records which items the user selects. Setting a MultiChoice question stores the answer and
 * redraws it. DisplayControl throws away any old checkboxes and builds new ones whose Tag is the
 * item index, which the event handlers use to find the matching answer. Each item's image is
 * loaded on the thread pool. Checking a box adds the index to the user's answers unless
 * MaxToSelect is reached, in which case the box is forced back to unchecked. Check marks are drawn
 * through the Image property instead of the standard tick.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Threading;


using ClientExam;
using examdata.client.examProperties.answers;
using examdata;
using examdata.client.examProperties;
using examlib.Usercontrols;
using System.Collections.Generic;

namespace examlib.UserControls.MultiChoiceUI
{
    public class MultiChoiceCtrl : CustomUserControl
    {
        /// <summary>
        /// Checkboxes currently shown, in display order, so list position matches each box's Tag
        /// index.
        /// </summary>
        protected List<CheckBox> displayedChkBox = new List<CheckBox>();
        Image _checkImage;
        Image _unCheckImage;

        protected MultiChoice _answer;

        public MultiChoiceCtrl()
        {
            InitializeComponent();
        }

        internal override string HowToStr()
        {
            return ClientShell.getLanguagePhrase("Click an item to select it as your answer");
        }

        internal override void OnScroll(object sender, ScrollEventArgs e)
        {
            //don't scroll changing images on the custom user control
            return;
        }

        /// <summary>
        /// Loaded from resources on first use and then cached.
        /// </summary>
        Image CheckedImage
        {
            get
            {
                if (_checkImage == null)
                {
                    _checkImage = ClientExam.Properties.Resources.CheckMark.ToBitmap();
                }
                return _checkImage;
            }
        }

        /// <summary>
        /// A blank, transparent 32x32 bitmap, created once, so unchecked boxes still get an image
        /// of the same kind as checked ones.
        /// </summary>
        Image UnCheckedImage
        {
            get
            {
                if (_unCheckImage == null)
                {
                    _unCheckImage = new Bitmap(32, 32);
                    using (Graphics g = Graphics.FromImage(_unCheckImage))
                    {
                        g.Clear(Color.Transparent);
                    }
                }
                return _unCheckImage;
            }
        }


        /// <summary>
        /// Questions whose answer is not a MultiChoice are ignored, and the control keeps its
        /// previous question.
        /// </summary>
        protected override void setQuestionToDisplay(Question value)
        {
            if (value.answerDetail is MultiChoice)
            {
                _question = value;
                _answer = (MultiChoice)_question.answerDetail;
                UpdateLayout();
                Display();
            }
        }

        /// <summary>
        /// The minimum size is the larger of the background image size and the stacked button
        /// column. For example, with a button height of 40 and 3 answers the height is (40 + 8) * 3
        /// + 8 = 152, and the width is the button width plus 16.
        /// </summary>
        public override void calcMinSize()
        {
            if (_question != null)
            {
                AnswerDetail detail = _question.answerDetail;
                Size newSize = new Size(0, 0);
                // A background image ID equal to uint.MaxValue is treated as no background image,
                // so the size starts at 0 by 0.
                if (detail.getBackgroundImageID() != uint.MaxValue)
                {
                    newSize = detail.getBackgroundImage().Size;
                }

                int computedHeight = ((StaticValues.ChoiceButSize.Height) + 8) * _answer.AnswerCount + 8;
                if (computedHeight > newSize.Height)
                {
                    newSize.Height = (int)computedHeight;
                }
                int computedWidth = StaticValues.ChoiceButSize.Width + 16;
                if (computedWidth > newSize.Width)
                {
                    newSize.Width = (int)computedWidth;
                }

                detail.MinSize = newSize;
            }
        }

        protected override void UpdateLayoutControl()
        {
            Question q = this.QuestionToDisplay;
        }

        //override the control sizer again
        protected override void DisplayControl()
        {
            // Clears and disposes the old boxes first, so repeated redraws do not pile up controls
            // or handlers.
            Controls.Clear();

            foreach (CheckBox chk in displayedChkBox)
            {
                chk.Dispose();
            }
            displayedChkBox.Clear();
            BackColor = _answer.BackColor;
            Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);

            // Boxes are stacked with an 8-pixel margin: with height 40, the first sits at top 8
            // and the second at top 56.
            int left = 8, top = 8;

            for (int i = 0; i < _answer.AnswerCount; i++)
            {
                Item answer = _answer.getAnswer(i);
                CheckBox chk = createCheckBox();
                if (!string.IsNullOrEmpty(answer.Text))
                {
                    chk.Text = answer.Text;
                }


                chk.Location = new Point(left, top);
                chk.Size = StaticValues.ChoiceButSize;
                // The index in Tag is how the handlers and canCheckBox map a box back to its
                // answer item.
                chk.Tag = i;

                // Loads the item image off the UI thread; the object array carries the image ID,
                // the target box and the store it is read from.
                ThreadPool.QueueUserWorkItem(new WaitCallback(DrawingUtils.SetDisplayImageThreaded), new object[] { answer.ImageID, chk, answer.MassStore });

                // if its a certain Question type and need ot user check it
                if (_answer.UserAnswersContains(i))
                {
                    // Checked is set before CheckedChanged is hooked, so restoring saved answers
                    // does not run canCheckBox.
                    chk.Checked = true;
                }
                else
                {
                    chk.Checked = false;
                }
                chk.CheckedChanged += new EventHandler(Checkbox_CheckStateChanged);
                setCheckBoxImage(chk);
                displayedChkBox.Add(chk);


                Controls.Add(chk);

                //Update the left and top positions for the next button
                top += chk.Size.Height + 8;
            }

            this.MinimumSize = _answer.MinSize;
            if (displayedChkBox.Count > 0)
            {
                CheckBox lastbut = displayedChkBox[displayedChkBox.Count - 1];
                // The control is sized to reach the last box's right and bottom edges; with no
                // answers the size is left unchanged.
                Size = new Size(lastbut.Right, lastbut.Bottom);
            }
            OnLayoutAnswerControl(new object(), EventArgs.Empty);
        }

        /// <summary>
        /// Does nothing while the control is locked against further answers; otherwise it updates
        /// the user's answers and the check image.
        /// </summary>
        protected virtual void Checkbox_CheckStateChanged(object sender, EventArgs e)
        {
            if (LockedNoMoreAnswers)
                return;
            CheckBox chk = sender as CheckBox;
            if (sender != null)
            {
                canCheckBox(chk);
                setCheckBoxImage(chk);
            }
        }

        /// <summary>
        /// Indeterminate state leaves the current image unchanged.
        /// </summary>
        protected void setCheckBoxImage(CheckBox box)
        {
            switch (box.CheckState)
            {
                case CheckState.Unchecked:
                    box.Image = UnCheckedImage;
                    break;
                case CheckState.Checked:
                    box.Image = CheckedImage;
                    break;
            }
        }


        /// <summary>
        /// Returns true only when a newly checked box is accepted. For example, with MaxToSelect 2
        /// and two answers already chosen, checking a third removes nothing, unchecks the box and
        /// returns false. Unchecking a box takes its index out of the user's answers. Boxes without
        /// an int Tag are left alone.
        /// </summary>
        protected virtual bool canCheckBox(CheckBox item)
        {
            //need to know what button it is attached to
            if (item.Tag is int)
            {
                int index = (int)item.Tag;
                if (item.Checked)
                {
                    //need to check there is no limit on number of selectable options
                    //no limit if MaxToSelect == 0
                    if (_answer.MaxToSelect == 0 || _answer.UserCount < _answer.MaxToSelect)
                    {
                        _answer.addUserAnswer(index);
                        return true;
                    }
                }
                //otherwise if user has checked it or its already in the answers remove it
                if (_answer.UserAnswersContains(index))
                {
                    _answer.removeUserAnswer(index);
                }
                // and you must uncheck it cos there are too many checked
                // you are professionally _not_ supposed to set the checked field,
                // so do both to make sure it does not get checked by the window
                item.Checked = false;
                item.CheckState = CheckState.Unchecked;
                return false;
            }
            return false;
        }


        CheckBox createCheckBox()
        {
            // Mnemonics are turned off so an ampersand in answer text is shown as typed.
            CheckBox chk = DrawingUtils.createChkButton(Theme.CheckBoxBackColor);
            chk.UseMnemonic = false;
            chk.Font = this.Font;
            chk.ForeColor = this.ForeColor;
            chk.Visible = true;
            chk.Enabled = true;
            return chk;
        }



        protected override void ControlShutDown()
        {
            displayedChkBox.Clear(); //again we intentionally have not disposed the buttons.
        }

        internal override void lockDisplayforMarking(bool lockDisplay)
        {
            // Disabling the control also disables every child checkbox, so no answers can change
            // while marking.
            Enabled = !lockDisplay;
        }

        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Component Designer generated code

        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // MultiChoiceCtrl
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.Name = "MultiChoiceCtrl";
            this.Size = new System.Drawing.Size(481, 411);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
