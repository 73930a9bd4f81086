/*
 * Edits the list of answer options of a multiple-choice answer as a scrolling grid of rows. Each
 * row holds an image button, a caption text box and a remove button. Every edit writes straight
 * into the shared MultiChoice object and then calls one of the base panel's save-and-redraw
 * methods. AddButton builds the rows, either all at once from generateControls or one at a time
 * when Add is clicked. Each row's index is stored in its control names and in the text box Tag,
 * and the handlers read it back to find which answer to change. Images load on thread-pool
 * threads, so building a row does not wait for them.
 */
#region

using System;
using System.Collections.Generic;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using ClientExam.Properties;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib;
using examlib.UserControls;
using examlib.UserControls.MultiChoiceUI;
using examlib.Usercontrols;

#endregion

namespace ClientExam.QuestionWizard.ChoiceEditPanels
{
    public class EditPanelChoiceChoices : EditPanelGenericAddAndScroll
    {
        #region Properties

        private readonly EditMultiChoice _ctrl;
        private readonly MultiChoice _answer;

        /// <summary>
        /// Maps each row's answer index to its three controls. It is created fresh in
        /// generateControls, so AddButton must not run before that, and Dictionary.Add throws if
        /// the same index is added twice.
        /// </summary>
        private Dictionary<int, Control[]> buttonSets;

        private System.ComponentModel.IContainer components;

        #endregion

        #region Constructors

        public EditPanelChoiceChoices(MultiChoice Answer, EditMultiChoice ctrl) : base(Answer, ctrl)
        {
            _ctrl = ctrl;
            _answer = Answer;

            // hack to pre-init the surface area so the first update is fast.
            // not sure why it's slow on first paword frame, it's just
            // a plane panel that hasn't been drawn to yet.
            // we might be able to remove this when we have the painting
            // done earlier, but it will still have the delay each time a new area
            // has it's first draw occur.

            IntPtr handle = Handle;

            DoubleBuffered = true;

            btnAdd.Text = ClientShell.getLanguagePhrase("Add Choice");

            InitControls();
        }

        #endregion

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Add Answers");
        }

        public override String ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Add and Edit Answers");
        }

        public override void controlVisibleChanged()
        {
            // Acts only when the panel becomes visible; while options are being edited, the
            // EditMultiChoice control is told to show AnswerView.None.
            if (Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Add All Answer Options, and set the words / images for them"));
                _ctrl.ViewOnly(AnswerView.None);
            }
        }

        protected override void btnAdd_Click(object sender, EventArgs e)
        {
            // New answers are refused once the count reaches StaticValues.MaxItems. The count is
            // read before adding, so the new answer's index equals the old count.
            if (_answer.AnswerCount < StaticValues.MaxItems)
            {
                Int32 next = _answer.AnswerCount;
                // The placeholder caption is the index as text, so the fourth answer (next = 3)
                // starts as "3"; UInt32.MaxValue as the image ID marks it as having no image.
                _answer.addAnswer(new Item(_answer.massStore, string.Format("{0}",next), UInt32.MaxValue), next, false);
                RecalcSaveAndReDrawAnswer();

                // Only the new row is built and appended to the scroll panel, rather than
                // regenerating every row.
                Control[] set = AddButton(next);
                scrollPnl.Controls.AddRange(set);
                
                set[1].Focus(); // move to the textbox.
            }
            else
            {
                MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."),
                                ClientShell.getLanguagePhrase("Maximum Items Reached"));
            }
        }

       

        protected override List<Control> generateControls()
        {
            // Rebuilding starts from an empty map, so rows from a previous build are forgotten and
            // indices 0 to AnswerCount - 1 are added again in order.
            buttonSets = new Dictionary<int, Control[]>();
            List<Control> temp = new List<Control>();
          
            for (int i = 0; i < _answer.AnswerCount; i++)
            {
                temp.AddRange(AddButton(i));
            }

            return temp;
        }

        /// <summary>
        /// Builds the three controls for answer idx and records them in buttonSets; the caller is
        /// responsible for adding them to a container.
        /// </summary>
        private Control[] AddButton(Int32 idx)
        {
            Item item = _answer.getAnswer(idx);
            
            // controls are: thumbnail button, Text Box, Remove Button            
            ButtonX buttonUI = DrawingUtils.createPanelButton(Theme.PanelDefaultBackColor);
            // The index is encoded in the name as btn<idx>. The image and remove-image handlers
            // recover it through AnswerUtils.getIndexFromControlbyName and treat -1 as no index
            // found.
            buttonUI.Name = string.Format("btn{0}", idx);
            int yOffset = 0;
            int xOffset = 0;
            // Rows fill a two-row grid column by column: even indices sit on the top row, odd ones
            // 35 px lower, and each pair of indices moves 206 px right. For idx 3 that is column
            // 1, so the button lands at (214, 38) before scrolling.
            if (idx % 2 == 1)
            {
                yOffset = 35;
            }
            xOffset = (idx / 2) * 206;
            // AutoScrollPosition is zero or negative once the panel is scrolled, so adding it
            // keeps a row added later aligned with rows that have scrolled with the content.
            buttonUI.Location = new System.Drawing.Point(xOffset + 8 + scrollPnl.AutoScrollPosition.X, yOffset + 3 + scrollPnl.AutoScrollPosition.Y);
            buttonUI.Size = new System.Drawing.Size(42, 32);
            
            // add the context menu to the button
            ContextMenuStrip menu = new ContextMenuStrip();
            ToolStripMenuItem removeContext = new ToolStripMenuItem();
            menu.Items.AddRange(new ToolStripItem[] {removeContext});
            menu.Size = new System.Drawing.Size(153, 48);
            removeContext.Size = new System.Drawing.Size(152, 22);
            removeContext.Text = ClientShell.getLanguagePhrase("Remove");
            // The menu item keeps its button in Tag, and removeImage uses it to find the row.
            removeContext.Tag = buttonUI;
            removeContext.Click += removeImage;
            buttonUI.ContextMenuStrip = menu;

            // async set the image
            System.Threading.ThreadPool.QueueUserWorkItem(
                                   new System.Threading.WaitCallback(DrawingUtils.SetPanelImageThreaded), new object[] { item.ImageID, buttonUI, _answer.massStore });

            // handle click to select a new image
            buttonUI.Click += btnImage_Click;

            // add a textbox for the text            
            TextBox txtBox = new TextBox();
            // The text box and the remove button are placed 3 px after the previous control's
            // right edge, on the image button's top line.
            txtBox.Location = new System.Drawing.Point(buttonUI.Right + 3, buttonUI.Top);
            txtBox.Size = new System.Drawing.Size(128, 32);
            txtBox.Text = item.Text;
            // txt_TextChanged casts this Tag back to Int32 to find which answer's text to change.
            txtBox.Tag = idx;
            txtBox.TextChanged += txt_TextChanged;

            // add a remove button
            ButtonX btnRemove = new ButtonX();
            btnRemove.ColorTable = eButtonColor.Flat; 
            btnRemove.Size = new System.Drawing.Size(32, 32);
            btnRemove.Location = new System.Drawing.Point(txtBox.Right + 3, buttonUI.Top);
            btnRemove.Image = Resources.DeleteImage;
            // Named rem<idx> so btnRemove_Click can recover the index the same way the image
            // button does.
            btnRemove.Name = string.Format("rem{0}", idx);
            btnRemove.Click += btnRemove_Click;

            // return the set of controls for this answer item
            Control[] controlSet = new Control[] {buttonUI, txtBox, btnRemove };

            buttonSets.Add(idx, controlSet);

            return controlSet;
        }

        /// <summary>
        /// Clears the image of the row whose button is held in the menu item's Tag. If the answer
        /// already has no image (UInt32.MaxValue), nothing is saved or redrawn; otherwise, after
        /// saving, the button image is reloaded on a thread-pool thread with the cleared ID.
        /// </summary>
        private void removeImage(object sender, EventArgs e)
        {
            ToolStripMenuItem ts = sender as ToolStripMenuItem;
            if (ts != null)
            {
                ButtonX btn = ts.Tag as ButtonX;
                if (btn != null)
                {
                    int idx = AnswerUtils.getIndexFromControlbyName(btn);
                    if (idx > -1)
                    {
                        Item item = _answer.getAnswer(idx);
                        if(item.ImageID!=UInt32.MaxValue)
                        {
                            item.ImageID = uint.MaxValue;
                            RecalcSaveAndReDrawAnswer();
                            System.Threading.ThreadPool.QueueUserWorkItem(
                                    new System.Threading.WaitCallback(DrawingUtils.SetPanelImageThreaded), new object[] { item.ImageID, btn, _answer.massStore });                            
                        }
                    }
                }
            }
        }

        #region set the captions

        /// <summary>
        /// Runs on every keystroke: each time, the caption is copied into the answer, the
        /// EditMultiChoice control is redisplayed and the answer is saved.
        /// </summary>
        private void txt_TextChanged(object sender, EventArgs e)
        {
            var txt = sender as TextBox;
            if (txt != null)
            {
                Int32 idx = (Int32)txt.Tag;
                _answer.getAnswer(idx).Text = txt.Text;
                _ctrl.Display();          
                saveAndReDisplayAnswer();
            }
        }

        #endregion

        #region remove button

        /// <summary>
        /// After a removal the later answers' indices shift down, but their names and tags still
        /// hold the old numbers. So the rows are not patched; InitControls is called to set the
        /// panel up again.
        /// </summary>
        private void btnRemove_Click(object sender, EventArgs e)
        {
            Int32 idx = AnswerUtils.getIndexFromControlbyName(sender as Control);
            if (idx > -1)
            {
                _answer.removeAnswer(idx);
                RecalcSaveAndReDrawAnswer();
                InitControls();
            }
        }

        #endregion

        #region image set / change / remove

        /// <summary>
        /// Opens the picker for image attachments in the answer's store. Only on OK is the chosen
        /// FileID stored, saved and loaded into the button asynchronously; Cancel leaves the answer
        /// unchanged.
        /// </summary>
        private void btnImage_Click(object sender, EventArgs e)
        {
            Int32 idx = AnswerUtils.getIndexFromControlbyName(sender as Control);
            if (idx > -1)
            {
                ButtonX btn = sender as ButtonX;

                EditAttachSelectDialog selDialog = new EditAttachSelectDialog(this, _answer.massStore, AttachmentType.IMAGE);
                IntPtr handle = selDialog.Handle; // pre init it to increase speed of opening.
                if (selDialog.ShowDialog(this) == DialogResult.OK)
                {
                    _answer.getAnswer(idx).ImageID = selDialog.FileID;
                    RecalcSaveAndReDrawAnswer();
                    System.Threading.ThreadPool.QueueUserWorkItem(
                               new System.Threading.WaitCallback(DrawingUtils.SetPanelImageThreaded), new object[] { _answer.getAnswer(idx).ImageID, btn, _answer.massStore });
                }
            }
        }

        #endregion

        #region Component Designer generated code

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // EditPanelChoiceChoices
            // 
            this.Name = "EditPanelChoiceChoices";
            this.Size = new System.Drawing.Size(442, 200);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
