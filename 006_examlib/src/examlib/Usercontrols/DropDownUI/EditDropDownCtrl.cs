/*
 * Lets an author edit a drop-down answer in place. DisplayControl builds one text box per answer
 * string and, between strings, a button for each drop-down list; LayoutBoxes then flows them into
 * rows and records the minimum size on the answer. Typing, Enter, Delete, Backspace and
 * double-clicking a selection change the answer model, store it with updateMeInStore and then call
 * Display. Clicking a list button opens an ItemListctrl popup; dlg holds at most one at a time,
 * and it edits that list's options and correct choice. After show has hooked the parent's
 * SizeChanged and the form's Move, a parent resize re-applies the size and a form move re-places
 * the popup; hide unhooks both.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using examlib.UserControls.Draggable;
using examlib.Usercontrols;
using examdata.client.examProperties.answers;
using examdata.client.examProperties;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using DevComponents.DotNetBar.Rendering;
using ClientExam.QuestionWizard;
using ClientExam.QuestionWizard.DropDownEditPanels;
using ClientExam;
using System.Drawing;
using ClientExam.Properties;

namespace examlib.UserControls.DropDownUI
{
    public class EditDropDownCtrl : DropDownControl, IEditMode
    {
        private ContextMenuStrip rightClickMenu;
        private System.Windows.Forms.ToolStripMenuItem deleteItem;
        /// <summary>
        /// Raised in the constructor and lowered in ControlShutDown when the menu handlers are
        /// attached and detached.
        /// </summary>
        private int mainEveCt = 0;
        /// <summary>
        /// Stays at 0 or 1, so show attaches the parent resize and form move handlers at most once
        /// and hide detaches them only if they were attached.
        /// </summary>
        private int sizemoveEveCt = 0;
        /// <summary>
        /// True only after ViewOnly(AnswerView.Answers); DisplayControl builds the editable layout
        /// only when it is set.
        /// </summary>
        private bool EditAnswers;
        /// <summary>
        /// The one open popup, or null; closePopup disposes it and clears this field.
        /// </summary>
        private ItemListctrl dlg;
        /// <summary>
        /// The text boxes in answer-string order; each box's Tag holds its string index.
        /// </summary>
        private List<DevComponents.DotNetBar.Controls.TextBoxX> listTextBox = new List<DevComponents.DotNetBar.Controls.TextBoxX>();
        /// <summary>
        /// Keyed by string index i, and the button sits after string i. No key exists for the last
        /// string or for any string that ends a line.
        /// </summary>
        private Dictionary<int, DevComponents.DotNetBar.ButtonX> listCombos = new Dictionary<int, DevComponents.DotNetBar.ButtonX>();
        /// <summary>
        /// Index of the text box to focus after the next layout; -1 means none, and LayoutBoxes
        /// resets it once it has been used.
        /// </summary>
        private int StrToSel = -1;

        public EditDropDownCtrl()
        {
            // Builds the right-click menu, whose only item is Delete; cb_MouseClick attaches the
            // menu only for a right-click on a list button.
            rightClickMenu = new ContextMenuStrip();
            this.deleteItem = new System.Windows.Forms.ToolStripMenuItem();
            this.rightClickMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.deleteItem});
            this.rightClickMenu.Size = new System.Drawing.Size(153, 48);
            // 
            // deleteToolStripMenuItem
            // 
            this.deleteItem.Size = new System.Drawing.Size(152, 22);
            this.deleteItem.Text = ClientShell.getLanguagePhrase("Delete");
            this.deleteItem.Click += new System.EventHandler(this.deleteTool_Click);

            // Leaving the menu detaches it from the control and forgets the target button, so a
            // later right-click elsewhere does not show it.
            rightClickMenu.MouseLeave += new EventHandler(rightClickMenu_MouseLeave);
            mainEveCt++;
        }

        private void rightClickMenu_MouseLeave(object sender, EventArgs e)
        {
            this.ContextMenuStrip = null;
            deleteItem.Tag = null;
            rightClickMenu.Hide();
        }

        public void show()
        {
            // Requires a parent, and FindForm must return a form, since the form's Move event is
            // subscribed as well.
            if (sizemoveEveCt == 0 && Parent != null)
            {
                Parent.SizeChanged += new EventHandler(Parent_SizeChanged);
                FindForm().Move += new EventHandler(Parent_Move);
                sizemoveEveCt++;
            }
        }

        public void hide()
        {
            if (sizemoveEveCt > 0)
            {
                // A new delegate for the same instance method compares equal, so -= removes the
                // handler that show added.
                Parent.SizeChanged -= new EventHandler(Parent_SizeChanged);
                FindForm().Move -= new EventHandler(Parent_Move);
                sizemoveEveCt--;
            }
            // Closing the popup and emptying Controls and both lists leaves nothing behind; the
            // next DisplayControl builds everything again.
            closePopup();
            Controls.Clear();
            listTextBox.Clear();
            listCombos.Clear();
        }

        private void Parent_Move(object sender, EventArgs e)
        {
            movePopups();
        }

        /// <summary>
        /// A parent resize snaps the control back to the minimum size recorded by LayoutBoxes.
        /// </summary>
        private void Parent_SizeChanged(object sender, EventArgs e)
        {
            setSize();
        }

        public override void showPanelForBackground()
        {
            ViewOnly(AnswerView.None);
        }
        internal void ViewOnly(AnswerView val)
        {
            // The list buttons are about to be rebuilt, so a popup positioned under one of them is
            // closed first.
            closePopup();
            EditAnswers = false;
            if (val == AnswerView.Answers)
                EditAnswers = true;
            Display();
        }

        protected override void ControlShutDown()
        {
            deleteItem.Click -= new EventHandler(deleteTool_Click);
            rightClickMenu.MouseLeave -= new EventHandler(rightClickMenu_MouseLeave);
            mainEveCt--;
            // This is Control.Hide, which only hides the control; it does not run hide(), so the
            // Move and SizeChanged handlers are not detached here.
            Hide();
        }

        protected override void DisplayControl()
        {
            // Clearing first keeps boxes from an earlier build out of the lists LayoutBoxes walks.
            listTextBox.Clear();
            listCombos.Clear();
            // Outside edit mode, the base class draws the answer and the editing controls are not
            // built.
            if (!EditAnswers)
            {
                base.DisplayControl();
                OnLayoutAnswerControl(new Object(), EventArgs.Empty);
                return;
            }

            Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
            List<Control> lc = new List<Control>();
            string[] strings = _answer.Strings;
            // Controls are added in reading order. For example, strings "The ", " sat on the ", "
            // mat" with no line breaks give box 0, button 0, box 1, button 1, box 2.
            for (int i = 0; i < strings.Length; i++)
            {
                string item = strings[i];
                DevComponents.DotNetBar.Controls.TextBoxX tbx = new DevComponents.DotNetBar.Controls.TextBoxX();
                tbx.Font = Font;
                tbx.Text = item;
                tbx.WatermarkColor = Color.DarkGray;
                tbx.WatermarkText = ClientShell.getLanguagePhrase("Text Here");
                tbx.WatermarkBehavior = eWatermarkBehavior.HideNonEmpty;
                tbx.Tag = i;
                listTextBox.Add(tbx);
                if (EditAnswers)
                {
                    tbx.Enabled = true;
                    tbx.PreviewKeyDown += new PreviewKeyDownEventHandler(mytextbox_PreviewKeyDown);
                    tbx.TextChanged += new EventHandler(t_TextChanged);
                    tbx.MouseDoubleClick += new MouseEventHandler(text_MouseDoubleClick);
                }
                lc.Add(tbx);
                // A button goes only between two strings on the same line. Its caption is the
                // current correct option of list i.
                if (i < strings.Length - 1)
                {
                    if (!_answer.isNewLine(i))
                    {
                        DevComponents.DotNetBar.ButtonX cb = new DevComponents.DotNetBar.ButtonX();
                        cb.Tag = i;
                        cb.TabIndex = (i);
                        cb.Font = Font;
                        cb.AutoSize = true;
                        cb.Text = _answer.getCorrectAnswer(i);
                        if (EditAnswers)
                        {
                            cb.Tooltip = ClientShell.getLanguagePhrase("Click to Show / Hide the list of options in the Drop Down Menu");
                            // MouseUp is used so the handler gets the mouse button and can tell a
                            // left-click (open the list) from a right-click (delete menu).
                            cb.MouseUp += new MouseEventHandler(cb_MouseClick);
                        }
                        listCombos.Add(i, cb);
                        lc.Add(cb);
                    }
                }
            }
            SuspendLayout();
            Controls.Clear();
            Controls.AddRange(lc.ToArray());
            // The controls have no positions yet; LayoutBoxes places them, sets the minimum size
            // and resumes layout.
            LayoutBoxes();
            
            OnLayoutAnswerControl(new Object(), EventArgs.Empty);
        }

        /// <summary>
        /// Lays out left to right from (5,5). Each text box is its measured text width + 8 wide and
        /// max(measured height, 25) + 40 tall; a list button follows it, with a 3 px gap after the
        /// button. After a string that ends a line, the next row starts 75 px lower at x = 5.
        /// Example: a box whose text measures 60x20 gets size 68x65 at x = 5, and its button starts
        /// at x = 73. t_TextChanged calls this on every edit.
        /// </summary>
        public void LayoutBoxes()
        {
            SuspendLayout();
            int leftbound = 5;
            int maxright = leftbound;
            int maxtop = 5;
            int padding = 40;
            int minH = 25;
            int maxWidth = 50;
            int maxheight = 50;
            for (int i = 0; i < listTextBox.Count; i++)
            {
                DevComponents.DotNetBar.Controls.TextBoxX tbx = listTextBox[i];
                tbx.MinimumSize = new Size(0, minH);
                // When the box is empty, the watermark phrase is measured instead, so the box
                // stays wide enough to show it.
                SizeF size = SizeF.Empty;
                using (Graphics g = tbx.CreateGraphics())
                {
                    size = DrawingUtils.MeasureDisplayStringWidth(g, tbx.Text, Font, int.MaxValue, minH);
                    if (tbx.Text.Length < 1)
                    {
                        size = DrawingUtils.MeasureDisplayStringWidth(g, ClientShell.getLanguagePhrase("Text Here"), Font, int.MaxValue, minH);
                    }
                }

                tbx.Location = new Point(maxright, maxtop);
                int height = (size.Height > minH) ? (int)size.Height : minH;
                height += padding;
                tbx.Size = new Size((int)(size.Width + 8), height);
                maxright += tbx.Width;
                Controls.Add(tbx);
                maxWidth = maxWidth < tbx.Location.X + tbx.Size.Width ? tbx.Location.X + tbx.Size.Width : maxWidth;
                maxheight = maxheight < tbx.Location.Y + tbx.Size.Height ? tbx.Location.Y + tbx.Size.Height : maxheight;
                // A line break ends the row. In edit mode, a remove-line button is added at the
                // left edge, 37 px (1.5 × 25) below the row top, inside the 75 px row step.
                if (_answer.isNewLine(i))
                {
                    if (EditAnswers)
                    {
                        DevComponents.DotNetBar.ButtonX cb = new ButtonX();
                        cb.Tag = i;
                        cb.Image = Resources.DeleteImage;
                        cb.ImageFixedSize = new Size(24, 24);
                        cb.MouseUp += new MouseEventHandler(lineRemove_MouseUp);
                        cb.Tooltip = ClientShell.getLanguagePhrase("Click to remove the new line");
                        cb.Location = new Point(leftbound, maxtop + (int)(minH * 1.5));
                        cb.AutoSize = true;
                        Controls.Add(cb);
                    }
                    maxtop += minH * 3;
                    maxright = leftbound;
                }
                else if (i < listTextBox.Count - 1)
                {
                    DevComponents.DotNetBar.ButtonX cb = listCombos[i];
                    cb.Location = new Point(maxright, maxtop);
                    cb.MinimumSize = new Size(17, 28);
                    cb.AutoSize = true;
                    using (Graphics g = cb.CreateGraphics())
                    {
                        size = DrawingUtils.MeasureDisplayStringWidth(g, cb.Text, Font, int.MaxValue, minH);
                    }
                    // The button takes its measured text size, but never less than 17x28 because
                    // of the MinimumSize set above.
                    cb.Size = new Size((int)size.Width, (int)size.Height);
                    maxright = cb.Right + 3;
                    maxheight = maxheight < cb.Location.Y + cb.Size.Height ? cb.Location.Y + cb.Size.Height : maxheight;
                }
            }

            // After a rebuild caused by a key edit, focus goes to the requested box with the caret
            // at its start.
            if (StrToSel != -1)
            {
                foreach (var item in listTextBox)
                {
                    if ((int)item.Tag == StrToSel)
                    {
                        ActiveControl = item;
                        item.Select(0, 0);
                        break;
                    }
                }
                StrToSel = -1;
            }

            // Unless the ID equals UInt32.MaxValue, the background image's size also raises the
            // minimum width and height.
            if (_answer.getBackgroundImageID() != UInt32.MaxValue)
            {
                Size imgValue = _answer.getBackgroundImage().Size;
                if (imgValue.Width > maxWidth)
                {
                    maxWidth = imgValue.Width;
                }
                if (imgValue.Height > maxheight)
                {
                    maxheight = imgValue.Height;
                }
            }

            // The minimum starts at 50x50 and grows to cover every box, button and background
            // image. It is saved on the answer so setSize and later parent resizes can reuse it.
            _answer.MinSize = new Size(maxWidth, maxheight);
            setSize();
            ResumeLayout();
        }

        /// <summary>
        /// Both MinimumSize and Size are pinned to the recorded minimum, so the control never keeps
        /// a size other than the one LayoutBoxes computed.
        /// </summary>
        private void setSize()
        {
            MinimumSize = _answer.MinSize;
            Size = MinimumSize;
        }

        /// <summary>
        /// Finds the list button whose Tag matches the popup's list index and places the popup
        /// under it again; does nothing when no popup is open.
        /// </summary>
        private void movePopups()
        {
            if (dlg != null)
            {
                foreach (var control in listCombos.Values)
                {
                    if (control.Tag != null && control.Tag is int)
                    {
                        int index = (int)control.Tag;
                        if (dlg.ComboListIndex == index)
                        {
                            setPopupLocation(dlg, control.Left, control.Bottom, control.Top);
                            return;
                        }
                    }
                }
            }
        }
        #region Event Listeners/Done

        /// <summary>
        /// Clicking a remove-line button removes the line break after string index Tag, stores the
        /// answer and redraws, so the two lines join.
        /// </summary>
        void lineRemove_MouseUp(object sender, MouseEventArgs e)
        {
            if (sender != null && sender is ButtonX)
            {
                ButtonX tbx = (ButtonX)sender;
                if (tbx.Tag != null && tbx.Tag is int)
                {
                    int index = (int)tbx.Tag;
                    _answer.removeLine(index);
                    _answer.updateMeInStore();
                    Display();
                }
            }
        }

        private void mytextbox_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e)
        {
            
            // Any key pressed in a text box closes the open popup.
            closePopup();
            // Enter splits the box at the caret. For "Hello world" with the caret at 5, string i
            // becomes "Hello", "world" is inserted as string i+1, a line break is added after i,
            // and focus moves to i+1 after the redraw.
            if (e.KeyData == Keys.Return)
            {
                if (sender != null && sender is DevComponents.DotNetBar.Controls.TextBoxX)
                {
                    DevComponents.DotNetBar.Controls.TextBoxX tbx = (DevComponents.DotNetBar.Controls.TextBoxX)sender;
                    // This key path casts Tag without a type check, so it relies on every box
                    // built in DisplayControl carrying an int Tag.
                    int index = (int)tbx.Tag;
                    int index2 = tbx.SelectionStart;
                    _answer.insertString(tbx.Text.Substring(index2).Trim(), index + 1);
                    _answer.addNewLine(index);
                    _answer.UpdateString(tbx.Text.Substring(0, index2).Trim(), index);
                    _answer.updateMeInStore();
                    StrToSel = index + 1;
                    Display();
                    return;
                }
            }

            // Delete with the caret at the end of a box whose string ends a line removes that
            // break; focus stays on the same box.
            if (e.KeyData == Keys.Delete)
            {
                DevComponents.DotNetBar.Controls.TextBoxX tbx = (DevComponents.DotNetBar.Controls.TextBoxX)sender;
                int index = (int)tbx.Tag;
                if (tbx.SelectionStart == tbx.Text.Length && _answer.isNewLine(index))
                {
                    _answer.removeLine(index);
                    _answer.updateMeInStore();
                    StrToSel = index;
                    Display();
                    return;
                }
            }
            else if (e.KeyData == Keys.Back)
            {
                DevComponents.DotNetBar.Controls.TextBoxX tbx = (DevComponents.DotNetBar.Controls.TextBoxX)sender;
                int index = (int)tbx.Tag;
                if (tbx.SelectionStart == 0 && _answer.isNewLine(index - 1))
                {
                    _answer.removeLine(index - 1);
                    _answer.updateMeInStore();
                    StrToSel = index - 1;
                    Display();
                    return;
                }
            }
        }

        /// <summary>
        /// Each change writes the trimmed text into the model and re-runs LayoutBoxes so the box
        /// width follows the text. Display is not called, so the box being typed in is not rebuilt
        /// and keeps focus. ItemUpdate stores the question.
        /// </summary>
        void t_TextChanged(object sender, EventArgs e)
        {
            DevComponents.DotNetBar.Controls.TextBoxX tbx = sender as DevComponents.DotNetBar.Controls.TextBoxX;
            if (tbx != null)
            {
                if (tbx.Tag != null && tbx.Tag is int)
                {
                    int index = (int)tbx.Tag;
                    _answer.UpdateString(tbx.Text.Trim(), index);
                    LayoutBoxes();
                    ItemUpdate();
                }
            }
        }

        private void text_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            // Only without Alt and only with a non-empty selection; double-clicking a word in a
            // TextBox normally selects it.
            if ((ModifierKeys & Keys.Alt) == 0 && sender != null && sender is DevComponents.DotNetBar.Controls.TextBoxX)
            {
                DevComponents.DotNetBar.Controls.TextBoxX tbx = (DevComponents.DotNetBar.Controls.TextBoxX)sender;
                if (tbx.Tag != null && tbx.Tag is int && tbx.SelectionLength > 0)
                {
                    // Lists are capped at StaticValues.MaxItems; at the cap a message box is shown
                    // and nothing changes.
                    if (_answer.getNumOfLists() < examdata.StaticValues.MaxItems)
                    {

                        int index = (int)tbx.Tag;
                        int index2 = tbx.SelectionStart;
                        int index3 = tbx.SelectionLength;
                        // Turns the selection into a new list. For "The cat sat" with "cat"
                        // selected (start 4, length 3): string i becomes "The ", a list ["cat"] is
                        // added at i with option 0 correct, and " sat" is inserted as string i+1.
                        _answer.UpdateString(tbx.Text.Substring(0, index2), index);
                        _answer.addListCombo(new List<String> { tbx.SelectedText.Trim() }, index);
                        _answer.setCorrectAnswer(0, index);
                        _answer.insertString(tbx.Text.Substring(index2 + index3), index + 1);
                        _answer.updateMeInStore();
                        Display();
                    }
                    else
                    {
                        MessageBox.Show(this, ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."),
                            ClientShell.getLanguagePhrase("Maximum Items Reached"));
                    }
                }
            }
        }

        #endregion

        #region IEditMode Members/Done

        /// <summary>
        /// Returns two panels: a correct-answer panel initialised with this answer and control, and
        /// a background-image panel.
        /// </summary>
        SuperEditPanel[] IEditMode.GetEditPanels()
        {
            EditPanelDropDownCorrect correctPanel = new EditPanelDropDownCorrect();
            correctPanel.init(_answer, this);
            return new SuperEditPanel[] { correctPanel, 
                new EditPanelGenericBackImg(_answer, this) };
        }

        private void cb_MouseClick(object sender, MouseEventArgs e)
        {
            ButtonX itemTxt = sender as ButtonX;
            if (itemTxt != null && itemTxt.Tag != null)
            {
                if (e.Button == MouseButtons.Left)
                {
                    if (itemTxt.Tag is int)
                    {
                        int id = (int)itemTxt.Tag;
                        // closePopup returns the index of the popup it closed. Clicking the button
                        // whose popup is open therefore only closes it; any other button opens a
                        // new popup under itself, owned by the form.
                        if (closePopup() != id)
                        {
                            dlg = new ItemListctrl(this, _answer, id, this);
                            setPopupLocation(dlg, itemTxt.Left, itemTxt.Bottom, itemTxt.Top);
                            dlg.Show(this.FindForm());
                        }
                    }
                }
                else if (e.Button == MouseButtons.Right)
                {
                    // Right-click attaches the menu and remembers the clicked button in
                    // deleteItem.Tag for deleteTool_Click, then moves the menu so it opens 10 px
                    // up and left of the pointer.
                    this.ContextMenuStrip = rightClickMenu;
                    deleteItem.Tag = itemTxt;
                    this.ContextMenuStrip.Show();
                    Point loc = new Point(MousePosition.X, MousePosition.Y);
                    loc.Offset(-10, -10);
                    rightClickMenu.Location = loc;
                }
            }
        }

        /// <summary>
        /// Returns -1 when no popup was open.
        /// </summary>
        private int closePopup()
        {
            int closedID = -1;
            if (dlg != null)
            {
                closedID = dlg.ComboListIndex;
                dlg.Dispose();
                dlg = null;
            }
            return closedID;
        }

        private void deleteTool_Click(object sender, EventArgs e)
        {
            // The target button is the one stored by the right-click; with none stored, the click
            // does nothing.
            ButtonX itemTxt = deleteItem.Tag as ButtonX;
            if (itemTxt != null && itemTxt.Tag != null)
            {
                if (itemTxt.Tag is int)
                {
                    int id = (int)itemTxt.Tag;
                    // DeleteDropDown folds the list back into the text. The button is disposed
                    // here, and the redraw then builds a fresh set of buttons.
                    DeleteDropDown(id);
                    itemTxt.Dispose();
                }
                closePopup();
                ItemUpdate();
                this.ContextMenuStrip.Hide();
                this.ContextMenuStrip = null;
                deleteItem.Tag = null;
                Display();
            }
        }

        public void DeleteDropDown(int index)
        {
            // Joins string i, the list's correct option, a space and string i+1 into string i,
            // then removes list i and string i+1. "The ", "cat", " sat" become "The cat  sat".
            // Needs index + 1 to be a valid string index.
            string s = string.Format("{0}{1} {2}", _answer.Strings[index], _answer.getCorrectAnswer(index), _answer.Strings[index + 1]);
            _answer.UpdateString(s, index);
            _answer.removeList(index);
            _answer.removeString(index + 1);
        }


        /// <summary>
        /// Places the popup's top-left at the button's bottom-left in screen coordinates. It is
        /// pushed back left or up when it would pass the right or bottom edge of the whole virtual
        /// screen.
        /// </summary>
        private void setPopupLocation(ItemListctrl dlg, int Left, int Bottom, int Top)
        {
            if (dlg != null)
            {
                dlg.Location = (this.PointToScreen(new Point(Left, Bottom)));
                Rectangle r = System.Windows.Forms.SystemInformation.VirtualScreen;
                if (dlg.Right > r.Right)
                    dlg.Left = r.Right - dlg.Width;
                if (dlg.Bottom > r.Bottom)
                    dlg.Top = r.Bottom - dlg.Height;
                dlg.BringToFront();
            }
        }

        #endregion

        /// <summary>
        /// Stores the question that holds this answer, not only the answer.
        /// </summary>
        private void ItemUpdate()
        {
            _question.updateMeInStore();
        }

        /// <summary>
        /// Scrolling moves the buttons, and the popup stays where it was, so it is closed.
        /// </summary>
        internal override void OnScroll(object sender, ScrollEventArgs e)
        {
            closePopup();
        }
    }
    /// <summary>
    /// A borderless popup form for one drop-down list. Each option gets a row with a delete button,
    /// a text box and a "Correct" check box, and every change is written to the DropDown model and
    /// stored at once.
    /// </summary>
    public class ItemListctrl : System.Windows.Forms.Form
    {
        private Panel panel1;
        private Panel panel2;
        private DevComponents.DotNetBar.ButtonX btnAddItem;
        private List<string> listAnswers = new List<string>();
        private DropDown _answer;
        /// <summary>
        /// Index of the list being edited; EditDropDownCtrl compares it with its list buttons' Tags
        /// to find the popup's button.
        /// </summary>
        internal int ComboListIndex;
        private EditDropDownCtrl _ctrl;
        private System.ComponentModel.IContainer components;

        public ItemListctrl(Control _parent, DropDown answer, int iComboListIndex, EditDropDownCtrl ctrl)
        {
            _ctrl = ctrl;
            this._answer = answer;
            InitializeComponent();
            this.DoubleBuffered = true;
            // Reading Handle creates the form's window before any controls are built.
            IntPtr a = this.Handle;
            // Option rows use size 10 in the owning control's font family.
            this.Font = new Font(ctrl.Font.FontFamily, 10);
            listAnswers.AddRange(_answer.getAnswerList(iComboListIndex));
            ComboListIndex = iComboListIndex;
            InitControls();
            btnAddItem.Text = ClientShell.getLanguagePhrase("Add Item");
        }

        private void panel2_MouseDown(object sender, MouseEventArgs e)
        {
            _ctrl.ActiveControl = this;
            this.BringToFront();
        }

        private void ItemListctrl_Enter(object sender, EventArgs e)
        {
            _ctrl.ActiveControl = this;
            this.BringToFront();
        }

        /// <summary>
        /// Rebuilds all rows from the model. Rows are 40 px apart; up to 5 show without scrolling,
        /// and beyond that the height stays at 200 px and the width loses a scroll bar's width.
        /// With panel1 at 219 px and 3 options: unit = (219 − 15) / 6 = 34, so delete is 34, text
        /// 102 and check box 68 px wide, and the form height is 26 + 8 + 120 = 154.
        /// </summary>
        private void InitControls()
        {
            int rows = 5;
            listAnswers = _answer.getAnswerList(ComboListIndex);
            int width = 0;
            int height = 0;
            if (listAnswers.Count <= rows)
            {
                width = panel1.Width;
                height = listAnswers.Count * 40;
            }
            else
            {
                width = panel1.Width - System.Windows.Forms.SystemInformation.VerticalScrollBarWidth;
                height = rows * 40;
            }

            this.Height = btnAddItem.Bottom + 8 + height;
            int width2 = (width - 15) / 6;
            int toppos = 3;
            int i = 0;
            List<Control> list = new List<Control>();
            foreach (string item in listAnswers)
            {
                DevComponents.DotNetBar.ButtonX del = new DevComponents.DotNetBar.ButtonX();
                del.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;
                // Row controls are named "rem", "txt" and "chk" plus the row index. The handlers
                // parse the index from the fourth character on, so each prefix must stay three
                // letters long.
                del.Name = "rem" + i;
                del.Image = Resources.DeleteImage;
                del.ImageFixedSize = new Size(24, 24);
                del.Size = new Size(width2, 32);
                del.TabStop = false;
                del.Click += new EventHandler(btnRemove_Click);
                del.Location = new Point(3, toppos);
                // The last remaining option cannot be deleted.
                if (listAnswers.Count < 2)
                    del.Enabled = false;

                System.Windows.Forms.TextBox txt = new System.Windows.Forms.TextBox();
                txt.Text = item;
                txt.Name = "txt" + i;
                // Centres the text box vertically on the 32 px row.
                txt.Location = new Point(del.Right + 3, toppos + 16 - txt.Height / 2);
                txt.Size = new Size(width2 * 3, 32);
                txt.TextChanged += new EventHandler(t_TextChanged);

                System.Windows.Forms.CheckBox chk = new System.Windows.Forms.CheckBox();
                chk.Name = "chk" + i;
                chk.Text = ClientShell.getLanguagePhrase("Correct");
                chk.Font = new Font(this.Font.FontFamily, 8);
                chk.AutoSize = false;
                chk.Size = new Size(width2 * 2, 32);
                chk.TabStop = false;
                chk.CheckState = _answer.getCorrectAnswerIndex(ComboListIndex) == i ? CheckState.Checked : CheckState.Unchecked;
                chk.Location = new Point(txt.Right + 3, toppos);
                chk.CheckStateChanged += new EventHandler(chkIsCorrect_CheckStateChanged);
                list.AddRange(new Control[] { del, txt, chk });

                toppos += 40;
                i++;
            }
            SuspendLayout();
            panel2.Controls.Clear();
            panel2.Controls.AddRange(list.ToArray());
            ResumeLayout();
        }

        private void btnRemove_Click(object sender, EventArgs e)
        {
            ButtonX btn = sender as ButtonX;
            int j;
            if (btn.Name.Length > 3)
            {
                if (int.TryParse(btn.Name.Substring(3), out j))
                {
                    // The rows are rebuilt and the change stored only when the model reports that
                    // the option was removed.
                    if (_answer.removeAnswerFromSpecifiedCombo(j, ComboListIndex))
                    {
                        InitControls();
                        _answer.updateMeInStore();
                    }
                }
            }
        }

        /// <summary>
        /// Set while the handler re-checks the other boxes, so the CheckStateChanged events those
        /// assignments raise are ignored.
        /// </summary>
        bool bUpdating = false;
        private void chkIsCorrect_CheckStateChanged(object sender, EventArgs e)
        {
            if (!bUpdating)
            {
                bUpdating = true;
                CheckBox chk = sender as CheckBox;
                if (chk.Name.Length > 3)
                {
                    int j;
                    if (int.TryParse(chk.Name.Substring(3), out j))
                    {
                        // The changed row becomes the correct option even when the user unchecked
                        // it. The loop below then checks that row and unchecks all others, so
                        // exactly one box stays checked.
                        _answer.setCorrectAnswer(j, ComboListIndex);
                    }
                    for (int i = 0; i < panel2.Controls.Count; i++)
                    {
                        CheckBox ch = panel2.Controls[i] as CheckBox;
                        int c;
                        if (ch != null && int.TryParse(ch.Name.Substring(3), out c))
                        {
                            ch.Checked = (c == j);
                        }
                    }
                }
                bUpdating = false;
                _answer.updateMeInStore();
            }
        }

        private void t_TextChanged(object sender, EventArgs e)
        {
            System.Windows.Forms.TextBox tb = sender as System.Windows.Forms.TextBox;
            int j;
            if (tb.Name.Length > 3)
            {
                if (int.TryParse(tb.Name.Substring(3), out j))
                {
                    // Replaces option j in the list getAnswerList returns, then stores. The rows
                    // are not rebuilt, so the text box keeps focus.
                    _answer.getAnswerList(ComboListIndex)[j] = tb.Text;
                    _answer.updateMeInStore();
                }
            }
        }

        private void btnAddItem_Click(object sender, EventArgs e)
        {
            // Options per list are capped at StaticValues.MaxDropDownOptions. A new option's text
            // is its own index; with 3 options the new one reads "3".
            if (_answer.getAnswerListSize(ComboListIndex) < examdata.StaticValues.MaxDropDownOptions)
            {
                _answer.addAnswerToCombo(_answer.getAnswerListSize(ComboListIndex).ToString(), ComboListIndex);
                _answer.updateMeInStore();
                InitControls();
            }
            else 
            {
                MessageBox.Show(this, ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."),
                    ClientShell.getLanguagePhrase("Maximum Items Reached")); 
            }
        }

        protected override void Dispose(bool disposing)
        {
            // Disposes the designer container if one was created; base.Dispose releases the form
            // and its child controls.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// panel1 scrolls and is anchored on all sides. panel2 inside it grows and shrinks with its
        /// rows, so panel1 shows a scroll bar only once the rows are taller than it.
        /// </summary>
        private void InitializeComponent()
        {
            this.btnAddItem = new DevComponents.DotNetBar.ButtonX();
            this.panel1 = new System.Windows.Forms.Panel();
            this.panel2 = new System.Windows.Forms.Panel();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnAddItem
            // 
            this.btnAddItem.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnAddItem.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;
            this.btnAddItem.Location = new System.Drawing.Point(3, 3);
            this.btnAddItem.Name = "btnAddItem";
            this.btnAddItem.Size = new System.Drawing.Size(75, 23);
            this.btnAddItem.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnAddItem.TabIndex = 2;
            this.btnAddItem.Text = "Add Item";
            this.btnAddItem.Click += new System.EventHandler(this.btnAddItem_Click);
            // 
            // panel1
            // 
            this.panel1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.panel1.AutoScroll = true;
            this.panel1.Controls.Add(this.panel2);
            this.panel1.Location = new System.Drawing.Point(3, 32);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(219, 270);
            this.panel1.TabIndex = 0;
            // 
            // panel2
            // 
            this.panel2.AutoSize = true;
            this.panel2.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.panel2.Location = new System.Drawing.Point(0, 0);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(0, 0);
            this.panel2.TabIndex = 0;
            // 
            // ItemListctrl
            // 
            this.ClientSize = new System.Drawing.Size(226, 305);
            this.Controls.Add(this.btnAddItem);
            this.Controls.Add(this.panel1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "ItemListctrl";
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

    }
}
