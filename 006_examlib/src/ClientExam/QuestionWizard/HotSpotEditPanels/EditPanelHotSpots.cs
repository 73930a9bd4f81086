/*
 * Wizard step for adding, drawing and removing hotspot regions. For each answer item AddButton
 * builds three controls: a Draw/ReDraw button, a colour block and a remove button, placed two per
 * column in the scroll panel. Clicking a draw button starts a shape on the hotspot edit control
 * and disables every other draw button and every remove button until the same button, now labelled
 * End, is clicked again. iCurrentHotSpot holds the index being drawn, or -1 when none is. Hiding
 * the panel or adding a hotspot first ends any shape still open, and removing an item rebuilds
 * every control because indexes shift.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using examlib;
using examdata;
using TaltetraUtils;
using examdata.client.examProperties.answers;

namespace ClientExam.QuestionWizard.HotSpotEditPanels
{
    /// <summary>
    /// Adds the Required Controls for each Answer.
    /// </summary>
    public class EditPanelHotSpots : EditPanelGenericAddAndScroll
    {
        private examlib.UserControls.HotSpotUI.EditHotSpotCtrl _ctrl;
        private examdata.client.examProperties.answers.HotSpot _answer;

        /// <summary>
        /// Draw buttons, cleared and refilled by generateControls; used to lock the other buttons
        /// while a shape is drawn and to find a button labelled End.
        /// </summary>
        private List<DevComponents.DotNetBar.ButtonX> HotSpotButtonList = new List<DevComponents.DotNetBar.ButtonX>();

        /// <summary>
        /// Remove buttons, disabled while a shape is being drawn so that no item can be removed
        /// mid-drawing.
        /// </summary>
        List<DevComponents.DotNetBar.ButtonX> removeButtons = new List<DevComponents.DotNetBar.ButtonX>();

        private System.ComponentModel.Container components = null;

        /// <summary>
        /// Index of the hotspot being drawn, parsed from the draw button's name; -1 means
        /// AnsButton_Click's next click starts a shape instead of ending one.
        /// </summary>
        private int iCurrentHotSpot = -1;

        public EditPanelHotSpots(examdata.client.examProperties.answers.HotSpot answer, examlib.UserControls.HotSpotUI.EditHotSpotCtrl ctrl) : base(answer,ctrl)
        {
            _ctrl = ctrl;
            _answer = answer;
            // Reading Handle forces the window handle to be created now.
            var s = this.Handle;
            DoubleBuffered = true;

            btnAdd.Text = ClientShell.getLanguagePhrase("Add Hotspot");

            InitControls();
        }
        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Add Answers");
        }
        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Add and Edit Answers");
        }

        public override void controlVisibleChanged()
        {
            if (Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Add / Define all Hotspots,") + "\r\n" +
                              ClientShell.getLanguagePhrase("Draw / ReDraw - click to define a point for your region, you will need a minimum of 3 points.") + "\r\n" +
                              ClientShell.getLanguagePhrase("Please continue in the same direction after the 2nd point (e.g. clockwise or anti-clockwise)"));
            }
            else
                CloseAnyDrawingBtns();
        }

        /// <summary>
        /// A button reading End marks a shape still open; it is ended through the same click
        /// handler a user would use, so the shape is stored and every button is re-enabled.
        /// </summary>
        private void CloseAnyDrawingBtns()
        {
            foreach (DevComponents.DotNetBar.ButtonX button in HotSpotButtonList)
            {
                if (button.Text.Equals(ClientShell.getLanguagePhrase("End")))
                {
                    AnsButton_Click(button,EventArgs.Empty );
                }
            }
        }
        protected override void btnAdd_Click(object sender, EventArgs e)
        {
            int iCurrentAnswerNumber = _answer.AnswerCount;
            // Adding is refused only once the count already exceeds StaticValues.MaxItems.
            if (iCurrentAnswerNumber > StaticValues.MaxItems)
            {
                MessageBox.Show(this,
                                ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."),
                                ClientShell.getLanguagePhrase("Maximum Items Reached"));
                return;
            }

            CloseAnyDrawingBtns();

            // The new item takes the index equal to the old count, and only its own three controls
            // are appended, so the existing controls stay.
            examdata.client.examProperties.answers.ItemArea _item = new examdata.client.examProperties.answers.ItemArea(_answer.massStore, null, System.Drawing.Color.Transparent, null, uint.MaxValue);
            _answer.addAnswer(_item, iCurrentAnswerNumber);
            saveAndReDisplayAnswer();
            scrollPnl.Controls.AddRange(AddButton(iCurrentAnswerNumber));
        }

        protected override List<Control> generateControls()
        {
            HotSpotButtonList.Clear();

            List<Control> _list = new List<Control>();
            for (int index = 0; index < _answer.AnswerCount; index++)
            {
                _list.AddRange(AddButton(index));
            }
            return _list;
        }

        /// <summary>
        /// Layout example: index 3 is odd, so it drops 35 pixels into the second row and sits in
        /// column 3 / 2 = 1, giving x = 142 + 8 and y = 35 + 3. The panel's AutoScrollPosition
        /// (negative when scrolled) is added so that controls created after scrolling line up with
        /// the rest.
        /// </summary>
        private Control[] AddButton(int iItemToAdd)
        {
            var item = (examdata.client.examProperties.answers.Item)_answer.getAnswer(iItemToAdd);
            bool bCorrectAnswer = _answer.CorrectAnswersContains(iItemToAdd);
            string text = item.Text;
            LayoutUtils.UnloadBitmap bmpUnloader = item.getImage();

            DevComponents.DotNetBar.ButtonX _btn = new DevComponents.DotNetBar.ButtonX();
            _btn.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            // AnsButton_Click reads the index back from this name with Substring(3), so the "Ans"
            // prefix has to stay exactly three characters.
            _btn.Name = "Ans" + iItemToAdd.ToString();
            int extraWidth = 0;
            int extraHeight = 0;

            if (iItemToAdd % 2 == 1) extraHeight = 35;
            extraWidth = (iItemToAdd / 2) * 142;
            _btn.Location = new System.Drawing.Point(extraWidth + 8 + scrollPnl.AutoScrollPosition.X, extraHeight + 3 + scrollPnl.AutoScrollPosition.Y);

            _btn.Text = ClientShell.getLanguagePhrase("Draw");

            System.Drawing.PointF[] selArea = _answer.getAnswer(iItemToAdd).selectArea;
            // A region needs at least three points, so only an area with more than two counts as
            // drawn.
            if (selArea != null && selArea.Length > 2) _btn.Text = ClientShell.getLanguagePhrase("ReDraw");

            _btn.Size = new System.Drawing.Size(64, 32);

            examlib.UserControls.PaintControls.ColorBlock _colBlock = new examlib.UserControls.PaintControls.ColorBlock(examlib.Usercontrols.DrawingUtils.getSelectionColors(iItemToAdd), "Color" + iItemToAdd.ToString());
            _colBlock.Location = new System.Drawing.Point(_btn.Right + 3, _btn.Top);
            _colBlock.Size = new System.Drawing.Size(32, 32);
            // The draw button keeps its colour block in Tag so that StartShape can get the colour
            // for this index.
            _btn.Tag = _colBlock;

            DevComponents.DotNetBar.ButtonX _btnRemove = new DevComponents.DotNetBar.ButtonX();
            _btnRemove.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            // The remove button carries its item index in Tag, which btnRemove_Click reads.
            _btnRemove.Tag = iItemToAdd;
            _btnRemove.Location = new System.Drawing.Point(_colBlock.Right + 3, _colBlock.Top);
            _btnRemove.Anchor = AnchorStyles.Top | AnchorStyles.Left;
            _btnRemove.Size = new System.Drawing.Size(32, 32);
            _btnRemove.Image = global::ClientExam.Properties.Resources.DeleteImage;
            _btnRemove.Click += new EventHandler(btnRemove_Click);
            removeButtons.Add(_btnRemove);

            HotSpotButtonList.Add(_btn);
            _btn.Click += new EventHandler(AnsButton_Click);

            return (new Control[] { _btn, _colBlock, _btnRemove });
        }

        private void btnRemove_Click(object sender, EventArgs e)
        {
            DevComponents.DotNetBar.ButtonX btn = sender as DevComponents.DotNetBar.ButtonX;
            if (btn != null && btn.Tag is int)
            {
                // Removing shifts the later indexes, so all the controls are rebuilt to renumber
                // their names and tags before the answer is recalculated and redrawn.
                _answer.removeAnswer((int)btn.Tag);
            }
            InitControls();
            RecalcSaveAndReDrawAnswer();
        }

        private void AnsButton_Click(object sender, EventArgs e)
        {
            DevComponents.DotNetBar.ButtonX btn = sender as DevComponents.DotNetBar.ButtonX;
            // Acts as a toggle: the first click starts a shape for this button's hotspot, and the
            // next click ends it.
            if (iCurrentHotSpot == -1)
            {
                foreach (DevComponents.DotNetBar.ButtonX r_btn in removeButtons)
                {
                    r_btn.Enabled = false;
                }
                iCurrentHotSpot = System.Convert.ToInt32(btn.Name.Substring(3));
                _ctrl.StartShape((btn.Tag as examlib.UserControls.PaintControls.ColorBlock).color, iCurrentHotSpot);
                foreach (DevComponents.DotNetBar.ButtonX _btn in HotSpotButtonList)
                {
                    System.Windows.Forms.Control ctrl = _btn as System.Windows.Forms.Control;
                    // Only the clicked draw button stays enabled, by name, so its next click is
                    // the one that ends the shape.
                    ctrl.Enabled = (ctrl.Name == btn.Name);
                }
                btn.Text = ClientShell.getLanguagePhrase("End");
                return;
            }

            else
            {
                foreach (DevComponents.DotNetBar.ButtonX _btn in HotSpotButtonList)
                {
                    _btn.Enabled = true;
                }
                // The shape is ended for the stored index before that index is reset, and the
                // answer is recalculated and saved before the button label is chosen.
                _ctrl.EndShape(iCurrentHotSpot);
                RecalcSaveAndReDrawAnswer();
                btn.Text = ClientShell.getLanguagePhrase("Draw");
                // The label becomes ReDraw only if the finished region has more than two points;
                // otherwise it stays Draw.
                if (_answer.getAnswer(iCurrentHotSpot) != null )
                    if (_answer.getAnswer(iCurrentHotSpot).selectArea != null && _answer.getAnswer(iCurrentHotSpot).selectArea.Length > 2) btn.Text = ClientShell.getLanguagePhrase("ReDraw");
                iCurrentHotSpot = -1;
                foreach (DevComponents.DotNetBar.ButtonX r_btn in removeButtons)
                {
                    r_btn.Enabled = true;
                }
                _ctrl.Invalidate();
                return;
            }
        }

        #region Component Designer generated code
        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            // Only managed components are disposed, and only when called from Dispose rather than
            // a finalizer.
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
            // EditPanelHotSpots2
            // 
            this.Name = "EditPanelHotSpots2";
            this.Size = new System.Drawing.Size(172, 102);
            this.ResumeLayout(false);

        }
        #endregion
    }
}
