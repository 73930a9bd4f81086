/*
 * Renders a drop-down answer as a row of text labels with a drop-down list in each gap between
 * segments, and writes the user's choices back to the answer. After a DropDown question is set,
 * DisplayControl discards and rebuilds every label and box from the answer's data, and LayoutBoxes
 * then places them and sizes the control. Each box is stored under the index of the segment it
 * follows, which is how a selection change finds the gap to save. lockDisplayforMarking disables
 * the current boxes and keeps the flag, so boxes built by a later rebuild start disabled too.
 */
using System;
using ClientExam;
using examlib.Usercontrols;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;

namespace examlib.UserControls.DropDownUI
{
    public class DropDownControl : CustomUserControl
    {
        /// <summary>
        /// Supplies the text segments, the choice list for each gap and the line-break marks, and
        /// receives the user's selected index for each gap.
        /// </summary>
        protected DropDown _answer;// the answer this class makes rep of  

        /// <summary>
        /// Keyed by the index of the text segment the box follows. Segments that end a line, and
        /// the last segment, get no box, so keys can skip numbers: with three segments and segment
        /// 0 ending a line, the only key is 1.
        /// </summary>
        Dictionary<int, ComboBoxEx> dropDownList = new Dictionary<int, ComboBoxEx>(); // nr to combobox
        /// <summary>
        /// One label per segment, in the same order as the answer's Strings, so an index here
        /// matches a key in dropDownList.
        /// </summary>
        List<LabelX> listText = new List<LabelX>();

        /// <summary>
        /// Kept so that boxes created by a later rebuild start disabled while the display is locked
        /// for marking.
        /// </summary>
        bool lockDisplay = false;
        IContainer components;

        public DropDownControl()
        {
            InitializeComponent();
        }

        #region virtual functions
        internal override String HowToStr()
        {
            return ClientShell.getLanguagePhrase("select the correct answer from the drop down's.");
        }

        internal override void OnScroll(object sender, ScrollEventArgs e)
        {
        }

        #endregion

        #region CustomUserControl members

        protected override void setQuestionToDisplay(Question value)
        {
            // Answers of any other kind are ignored and the previous question stays on screen.
            if (value.answerDetail is DropDown)
            {
                _question = value;
                _answer = (DropDown)_question.answerDetail;
                UpdateLayout();
                Display();
            }
        }

        protected override void UpdateLayoutControl()
        {
        }

        protected override void DisplayControl()
        {
            // All three collections are emptied together so a repeated display neither stacks old
            // controls nor leaves stale indexes in the lookups.
            Controls.Clear();
            listText.Clear();
            dropDownList.Clear();

            BackColor = _answer.BackColor;
            Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);

            // The graphics object is used only to measure choice text, so each box can be made as
            // wide as its longest entry.
            using (Graphics cg = CreateGraphics())
            {
                int lineSpacing = 25;
                int lineHeight = 20;
                string[] list = _answer.Strings;
                for (int i = 0; i < list.Length; i++) // Add text
                {
                    LabelX lab = new LabelX();
                    lab.BackColor = _answer.BackColor;
                    // Text the same colour as the background would be invisible, so the answer's
                    // own ForeColor is replaced with its inverse, and that change is kept in the
                    // answer.
                    if (_answer.ForeColor == _answer.BackColor)
                    {
                        _answer.ForeColor = DrawingUtils.GetInverseColor(_answer.ForeColor);
                    }
                    lab.ForeColor = _answer.ForeColor;

                    lab.Text = list[i];
                    lab.AutoSize = true;
                    Controls.Add(lab);
                    lab.Show();
                    listText.Add(lab);
                    // A gap follows segment i unless i is the last segment or segment i ends a
                    // line. For example, with the segments "The sky is", "and grass is" and "."
                    // and no line breaks, boxes follow segments 0 and 1.
                    if (i < list.Length - 1 && !_answer.isNewLine(i)) // Add combobox
                    {
                        ComboBoxEx box = createComboBoxEx();
                        box.Name = "list " + i;
                        // The tab index follows the segment index, so tabbing moves through the
                        // gaps in reading order.
                        box.TabIndex = i;
                        box.DropDownStyle = ComboBoxStyle.DropDownList;
                        box.Items.AddRange(_answer.getAnswerList(i).ToArray());
                        // The saved choice is restored before the handler is attached, so
                        // restoring it does not write back to the answer.
                        box.SelectedIndex = _answer.getUserAnswerIndex(i);
                        box.SelectedIndexChanged += dropDownList_SelectedIndexChanged;

                        // The width is that of the widest item in the control's font, but at least
                        // 10, plus 20 for the arrow. If the widest item measures 73 px, the box is
                        // 93 by 25.
                        int boxWidth = 10;
                        foreach (string s in box.Items)
                        {
                            int width = (int)cg.MeasureString(s, Font).Width;
                            if (width > boxWidth)
                            {
                                boxWidth = width;
                            }
                        }

                        box.Size = new System.Drawing.Size(boxWidth + lineHeight, lineSpacing);
                        if (lockDisplay)
                        {
                            box.Enabled = false;
                        }

                        dropDownList.Add(i, box);
                        Controls.Add(box);
                    }
                }
            }

            // Positions can only be set once every label and box exists and the labels have sized
            // themselves to their text.
            LayoutBoxes();
            OnLayoutAnswerControl(new object(), EventArgs.Empty);
        }



        /// <summary>
        /// Lays the controls out left to right from (5,5), each box right after its label and 8 px
        /// of space after each box. A segment that ends a line moves the next row 75 px down and
        /// back to x = 5. MaxWidth and MaxHeight start from their current values and only grow to
        /// the furthest right and bottom edges. They then become both the minimum size and the
        /// actual size.
        /// </summary>
        private void LayoutBoxes()
        {
            // Do the layout
            int lineStartX = 5;
            int lineX = lineStartX;
            int lineY = 5;
            int lineYSpacing = 25;
            for (int i = 0; i < listText.Count; i++)
            {
                LabelX lab = listText[i];
                lab.Location = new System.Drawing.Point(lineX, lineY);
                // Right depends on the label's AutoSize width, which it already has because it was
                // added and shown during the rebuild.
                lineX = lab.Right;

                MaxWidth = MaxWidth < lab.Location.X + lab.Size.Width ? lab.Location.X + lab.Size.Width : MaxWidth;
                MaxHeight = MaxHeight < lab.Location.Y + lab.Size.Height ? lab.Location.Y + lab.Size.Height : MaxHeight;

                if (_answer.isNewLine(i))
                {
                    lineY += lineYSpacing * 3;
                    lineX = lineStartX;
                }
                else if (i < listText.Count - 1)
                {
                    // The key exists because this branch uses the same condition as box creation:
                    // the segment does not end a line and is not the last one.
                    ComboBoxEx box = dropDownList[i];
                    box.Location = new System.Drawing.Point(lineX, lineY);
                    lineX = box.Right + 8;

                    MaxWidth = MaxWidth < box.Location.X + box.Size.Width ? box.Location.X + box.Size.Width : MaxWidth;
                    MaxHeight = MaxHeight < box.Location.Y + box.Size.Height ? box.Location.Y + box.Size.Height : MaxHeight;
                }
            }

            // UInt32.MaxValue is the value that means the answer has no background image. When
            // there is one, the control grows to at least the image's size.
            if (_answer.getBackgroundImageID() != UInt32.MaxValue)
            {
                Size bgSize = _answer.getBackgroundImage().Size;

                if (bgSize.Width > MaxWidth)
                {
                    MaxWidth = bgSize.Width;
                }
                if (bgSize.Height > MaxHeight)
                {
                    MaxHeight = bgSize.Height;
                }

            }

            MinimumSize = new Size(MaxWidth, MaxHeight);
            Size = MinimumSize;
        }

        /// <summary>
        /// Shared style for every gap box: owner-drawn items of a fixed 14 px height in the
        /// Office2007 style, anchored top-left.
        /// </summary>
        protected static ComboBoxEx createComboBoxEx()
        {
            ComboBoxEx box = new ComboBoxEx
            {
                Anchor = ((AnchorStyles)(AnchorStyles.Top | AnchorStyles.Left)),
                DisplayMember = "Text",
                DrawMode = DrawMode.OwnerDrawFixed,
                FormattingEnabled = true,
                ItemHeight = 14,
                Style = eDotNetBarStyle.Office2007
            };
            return box;
        }

        protected override void ControlShutDown()
        {
        }

        /// <summary>
        /// Only the boxes that exist now are changed. The stored flag covers boxes made by a later
        /// rebuild.
        /// </summary>
        internal override void lockDisplayforMarking(Boolean _lockDisplay)
        {
            Console.WriteLine(GetHashCode());
            foreach (ComboBoxEx box in dropDownList.Values)
            {
                box.Enabled = !_lockDisplay;
            }
            lockDisplay = _lockDisplay;
        }

        #endregion

        #region handling of the different comboboxes
        /// <summary>
        /// Whenever a combobox changes its value this method checks which ComboBox has been changed, and the updates
        /// the selected ComboBox in the answer. 
        /// Note that this locks the combobox for marking once the marking is set.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected virtual void dropDownList_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            // Once answers are locked, changes to a selection are no longer saved to the answer.
            if (LockedNoMoreAnswers)
            {
                return;
            }

            if (sender is ComboBoxEx)
            {
                ComboBoxEx changed = (ComboBoxEx)sender;

                // Finds the gap index by matching the sender against each stored box reference,
                // then saves the selected index under that gap.
                foreach (int n in dropDownList.Keys)
                {
                    if (changed == dropDownList[n])
                    {
                        _answer.setUserAnswer(changed.SelectedIndex, n);
                    }
                }
            }
        }

        #endregion

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Sets up autosizing without scaling and a starting size that LayoutBoxes replaces on the
        /// first display.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // DropDownControl
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSize = true;
            this.Name = "DropDownControl";
            this.Size = new System.Drawing.Size(398, 118);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
