/*
 * Edits a drag-and-drop question by building one draggable control per item in the answer's
 * storyboard, answer, correct-answer and user-location lists. ViewOnly picks one of four edit
 * modes, and the mode decides which items can move and which handlers they get. In the fixed,
 * locations and answers modes a drag snaps to the edges of nearby items unless Alt is held; on
 * release, an overlapping drop rebuilds the view and a clean drop writes the new location to the
 * model and the store. In the correct mode, dropping an answer onto a user-location rectangle
 * records a correct answer there, and the answer itself returns to its start. The right-click
 * delete menu relies on the edit panels from GetEditPanels, so that call must come before a delete
 * in the non-correct modes.
 */
using ClientExam.QuestionWizard;
using ClientExam.QuestionWizard.DragDropEditPanels;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib;
using examlib.Usercontrols;
using examlib.UserControls;
using examlib.UserControls.Draggable;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using utils;

namespace ClientExam.QuestionEditors.DragDropUI
{
    /// <summary>
    /// IEditMode lets the host fetch the editing panels for this control through GetEditPanels.
    /// </summary>
    public class EditDragDropCtrl : examlib.UserControls.DragDropUI.DragDropControl, IEditMode
    {

        /// <summary>
        /// Mode flags. ViewOnly clears all four and then sets at most one, so the modes never
        /// combine; with none set the control is view-only.
        /// </summary>
        private bool EditLocations;
        private bool EditAnswers;
        private bool EditFixed;
        private bool EditCorrect;

        /// <summary>
        /// Bitmap of user-location outlines, built on first paint and dropped by resetCacheImg so
        /// the next paint rebuilds it at the current size.
        /// </summary>
        private Image _cacheImage;


        /// <summary>
        /// Created by GetEditPanels and null before that call; deleteTool_Click delegates removal
        /// to the locations, story and answers panels.
        /// </summary>
        private EditPanelDragDropLocations editPanelLocations;
        private EditPanelDragDropCorrect editPanelCorrect;
        private EditPanelDragDropAnswers editPanelAnswers;
        private EditPanelDragDropStory editPanelStory;

        /// <summary>
        /// One menu serves both edit and correct modes; deleteItem.Tag carries the ItemLocation
        /// that the Delete entry acts on.
        /// </summary>
        private ContextMenuStrip rightClickMenu;
        private ToolStripMenuItem deleteItem;
        private IContainer components;
        
        //List of DragDropControls that are in the current Answertype set
        List<DraggableItemControl> storyCtrls = new List<DraggableItemControl>();
        /// <summary>
        /// These control lists are cleared and refilled on every DisplayControl pass, so they only
        /// hold controls currently on the surface.
        /// </summary>
        List<DraggableItemControl> answerCtrls = new List<DraggableItemControl>();
        /// <summary>
        /// Holds user-location controls, which are created only outside the correct mode.
        /// </summary>
        List<DraggableItemControl> UserCtrls = new List<DraggableItemControl>();
        /// <summary>
        /// Rectangles of the user locations, used as drop targets in the correct mode; both the
        /// paint handler and DisplayControl refill it from UserAnswers.
        /// </summary>
        List<Rectangle> userLocations = new List<Rectangle>();

        /// <summary>
        /// Controls for the correct answers; filled only in the correct mode and trimmed by
        /// removeCorrectAns during drops.
        /// </summary>
        List<DraggableItemControl> corrCtrls = new List<DraggableItemControl>();

        /// <summary>
        /// Pointer position at mouse-down, in the event's coordinates. It is not updated while
        /// moving: each move adds the difference from this press point to the control's location,
        /// so a press at (10,5) and a move event at (13,5) shift the item 3 px right.
        /// </summary>
        Point EditPrevLocation = new Point( -1, -1);
        /// <summary>
        /// Press point for correct-mode drags, used the same way as EditPrevLocation.
        /// </summary>
        Point CorrPrevLocation = new Point(-1, -1);

        /// <summary>
        /// Location of the item when a correct-mode drag starts, restored on release when the drop
        /// does not stay.
        /// </summary>
        Point originalLocation = new Point(-1, -1);


        /// <summary>
        /// The delete menu is built here in code rather than in InitializeComponent.
        /// </summary>
        public EditDragDropCtrl()
        {
            InitializeComponent();

            // The paint handler draws the cached user-location outlines, which is how targets show
            // in the correct mode, where no user-location controls exist.
            Paint += backgroundPanel_Paint;

            //setup deleting control menu
            rightClickMenu = new ContextMenuStrip();
            deleteItem = new ToolStripMenuItem();

            rightClickMenu.Items.AddRange(new ToolStripItem[] { deleteItem });
            // The fixed sizes fit the single Delete entry.
            rightClickMenu.Size = new Size(153, 48);

            deleteItem.Size = new Size(152, 22);
            // The menu text is looked up by phrase key so it follows the client's language.
            deleteItem.Text = ClientShell.getLanguagePhrase("Delete");
            deleteItem.Click += deleteTool_Click;

            // The menu closes as soon as the pointer leaves it, which also clears the item held in
            // its Tag.
            rightClickMenu.MouseLeave += rightClickMenu_MouseLeave;

        }


        #region painting




        /// <summary>
        /// Builds the cache once at the control's current size, refilling userLocations along the
        /// way, but draws it only in the correct mode. Each outline is shrunk by one pixel on every
        /// side: a location at (10,20) sized 100x40 is drawn at (11,21) sized 98x38, so adjacent
        /// outlines do not share a line.
        /// </summary>
        private void backgroundPanel_Paint(object sender, PaintEventArgs e)
        {
            if (_cacheImage == null)
            {
                Image img = new Bitmap(Size.Width, Size.Height);
                using (Graphics g = Graphics.FromImage(img))
                {

                    // Cleared first so repeated rebuilds do not leave duplicate rectangles.
                    userLocations.Clear();
                    foreach (ItemLocation loc in _answer.UserAnswers)
                    {
                        // The uninflated rectangle is stored, so hit tests use the full location
                        // and only the drawing is inset.
                        Rectangle rect = new Rectangle(loc.Location, loc.Size);
                        userLocations.Add(rect);
                        rect.Inflate(-1, -1);
                        DrawingUtils.DrawRectangle(Theme.DragDropUserCol, g, rect);
                    }
                }

                _cacheImage = img;
            }
            // The cache is built in every mode but shown only in the correct mode.
            if (_cacheImage != null && EditCorrect)
            {
                e.Graphics.DrawImageUnscaled(_cacheImage, 0, 0);
            }

        }

        /// <summary>
        /// Must be called after the size or the user locations change; otherwise the stale bitmap
        /// keeps being drawn. Invalidate queues a repaint, which rebuilds the cache.
        /// </summary>
        public void resetCacheImg()
        {
            if (_cacheImage != null)
            {
                _cacheImage.Dispose();
            }
            _cacheImage = null;

            Invalidate();
        }

        #endregion




        #region Display objects setup

        /// <summary>
        /// A null question or one whose answer is not a DragDrop is ignored, and the previous
        /// question and answer stay in place.
        /// </summary>
        protected override void setQuestionToDisplay(Question value)
        {
            if (value != null && value.answerDetail is DragDrop)
            {
                _question = value;
                _answer = (DragDrop)_question.answerDetail;
            }
        }

        /// <summary>
        /// Each call makes new panel instances and overwrites the panel fields, so later deletes go
        /// through the newest panels. The correct panel is set up through init rather than its
        /// constructor.
        /// </summary>
        SuperEditPanel[] IEditMode.GetEditPanels()
        {
            editPanelLocations = new EditPanelDragDropLocations(_answer, this);
            editPanelAnswers = new EditPanelDragDropAnswers(_answer, this);
            editPanelStory = new EditPanelDragDropStory(_answer, this);

            editPanelCorrect = new EditPanelDragDropCorrect();
            editPanelCorrect.init(_answer, this); 

            return new SuperEditPanel[]
            {
               
                editPanelAnswers,
                editPanelLocations,
                editPanelCorrect,
                editPanelStory,
                new EditPanelGenericBackImg(_answer,this )
            };
        }

        /// <summary>
        /// The background view clears every edit flag, so no item can be dragged while the
        /// background is being edited.
        /// </summary>
        public override void showPanelForBackground()
        {
            ViewOnly(AnswerView.None);

        }


        /// <summary>
        /// Hides the menu first so an item picked under the old mode cannot be deleted under the
        /// new one. A value with no case, such as None, leaves all four flags false. It then calls
        /// the inherited Display.
        /// </summary>
        internal void ViewOnly(AnswerView val)
        {
            HideContextMenu();

            EditCorrect = false;
            EditLocations = false;
            EditAnswers = false;
            EditFixed = false;

            switch (val)
            {
                case AnswerView.Fixed:
                    EditFixed = true;
                    break;
                case AnswerView.Locations:
                    EditLocations = true;
                    break;
                case AnswerView.Answers:
                    EditAnswers = true;
                    break;
                case AnswerView.Correct:
                    EditCorrect = true;
                    break;
                   
            }

            Display();
        }


        #region resetting layout

        /// <summary>
        /// Each time the control becomes visible it hooks the parent's SizeChanged and redisplays.
        /// </summary>
        private void DragDropEdit_VisibleChanged(object sender, EventArgs e)
        {
            if (Visible)
            {
                if (Parent != null)
                {
                    this.Parent.SizeChanged += Parent_SizeChanged;
                }

                Display();
            }

        }


        /// <summary>
        /// In the correct mode the size is left alone when the parent resizes; other modes snap
        /// back to the answer's minimum size.
        /// </summary>
        private void Parent_SizeChanged(object sender, EventArgs e)
        {
            if (!EditCorrect)
            {
                setSize();
            }

        }



        /// <summary>
        /// The control is held exactly at the answer's minimum size, and resizing only happens
        /// through MinSize.
        /// </summary>
        void setSize()
        {
            MinimumSize = _answer.MinSize;
            Size = MinimumSize;
        }



        #endregion

        #endregion

        #region DisplayControl


        /// <summary>
        /// Only grows MinSize, never shrinks it, so the minimum fits the right and bottom edges of
        /// every answer, user location and storyboard item. For example, an item at X 300 and 120
        /// wide against a minimum width of 400 raises the width to 420. Correct answers are not
        /// scanned because generateCorrectAns places them on user-location rectangles, which are
        /// already covered.
        /// </summary>
        public override void calcMinSize()
        {
            base.calcMinSize();

            var items = new List<ItemLocation>(_answer.Answers);
            items.AddRange(_answer.UserAnswers);
            items.AddRange(_answer.Storyboard);

            foreach (ItemLocation item in items)
            {
                if (item.Location.X + item.Width > _answer.MinSize.Width)
                {
                    _answer.MinSize = new Size(item.Location.X + item.Width, _answer.MinSize.Height);
                }
                if (item.Location.Y + item.Height > _answer.MinSize.Height)
                {
                    _answer.MinSize = new Size(_answer.MinSize.Width, item.Location.Y + item.Height);
                }
            }

        }

        /// <summary>
        /// Tears down and rebuilds every item control from the answer lists for the current mode,
        /// then raises the tracked extents, brings the active list to the front and fixes the size.
        /// </summary>
        protected override void DisplayControl()
        {
            if (_question != null)
            {
                //in case someone has clicked on us before resetting
                var oldCtrls = new List<DraggableItemControl>();
                // Handlers are detached before removal so a control that is still alive cannot
                // call back into this editor.
                foreach (Control ctrl in Controls)
                {
                    if (ctrl is DraggableItemControl)
                    {
                        RemoveEditHandlers(ctrl as DraggableItemControl);
                        RemoveCorrectHandlers(ctrl as DraggableItemControl);
                        oldCtrls.Add(ctrl as DraggableItemControl);
                    }
                }

                //clear
                Controls.Clear();
                //release old items once any event currently running on them has finished
                if (IsHandleCreated)
                {
                    // Deferring disposal until the message queue runs lets a handler that led to
                    // this rebuild, such as a mouse-up, return before its control is disposed.
                    BeginInvoke((MethodInvoker)delegate { foreach (DraggableItemControl old in oldCtrls) { old.Dispose(); } });
                }
                else
                {
                    // Without a window handle BeginInvoke cannot be used, so the old controls are
                    // disposed at once.
                    foreach (DraggableItemControl old in oldCtrls) { old.Dispose(); }
                }
                answerCtrls.Clear();
                storyCtrls.Clear();
                UserCtrls.Clear();
                corrCtrls.Clear();

                userLocations.Clear();

                // Every item control is given the same font, taken from the answer's font family
                // and size.
                Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);

                //add all storyboard ctrls
                foreach (ItemLocation loc in _answer.Storyboard)
                {
                    DraggableItemControl draggable = new DraggableItemControl(_answer.massStore ,loc, DraggableType.BACKGROUND, !EditCorrect, EditFixed, 1.0, Font);
                    Controls.Add(draggable);

                    // Storyboard items get edit handlers only in the fixed mode.
                    if (EditFixed)
                    {
                        AddEditHandlers(draggable);
                    }

                    storyCtrls.Add(draggable);

                    // In the correct mode MaxWidth and MaxHeight only grow to take in each
                    // control's right and bottom edge.
                    if (EditCorrect)
                    {
                        if (MaxWidth < draggable.Right) { MaxWidth = draggable.Right; }
                        if (MaxHeight < draggable.Bottom) { MaxHeight = draggable.Bottom; }
                    }
                }

                //add all Answer ctrls
                foreach (ItemLocation loc in _answer.Answers)
                {
                    // In the correct mode answers get correct-mode handlers, so dropping one onto
                    // a user location records a correct answer.
                    DraggableItemControl draggable = new DraggableItemControl(_answer.massStore, loc, DraggableType.ANSWER, !EditCorrect, EditAnswers || EditCorrect, 1.0, Font);
                    Controls.Add(draggable);

                    if (EditAnswers)
                    {
                        AddEditHandlers(draggable);
                    }
                    if (EditCorrect)
                    {
                        AddCorrectHandlers(draggable);
                    }

                    answerCtrls.Add(draggable);

                    if (EditCorrect)
                    {
                        if (MaxWidth < draggable.Right) { MaxWidth = draggable.Right; }
                        if (MaxHeight < draggable.Bottom) { MaxHeight = draggable.Bottom; }
                    }
                }


                //add all Correct ctrls
                if (EditCorrect)
                {
                    // Correct answers are built only in the correct mode, and each one can be
                    // dragged or deleted there.
                    foreach (ItemLocation loc in _answer.CorrectAnswers)
                    {
                        DraggableItemControl draggable = new DraggableItemControl(_answer.massStore, loc, DraggableType.CORRECT, EditCorrect, EditCorrect, 1.0, Font);
                        Controls.Add(draggable);

                        if (MaxWidth < draggable.Right) { MaxWidth = draggable.Right; }
                        if (MaxHeight < draggable.Bottom) { MaxHeight = draggable.Bottom; }

                        AddCorrectHandlers(draggable);

                        corrCtrls.Add(draggable);
                    }
                }

                //add all User ctrls
                foreach (ItemLocation loc in _answer.UserAnswers)
                {
                    // User-location controls exist only outside the correct mode; in the correct
                    // mode the locations become drop rectangles instead.
                    if (!EditCorrect)
                    {
                        DraggableItemControl draggable = new DraggableItemControl(_answer.massStore, loc, DraggableType.USER, EditLocations, EditLocations, 1.0, Font);
                        Controls.Add(draggable);

                        if (EditLocations)
                        {
                            AddEditHandlers(draggable);
                        }


                        UserCtrls.Add(draggable);
                    }
                    else
                    {
                        //we can't actually show user locations at this point,
                        //but we should record them for detecting conflicts as we draw
                        userLocations.Add(new Rectangle(loc.Location, loc.Size));
                    }

                    if (EditCorrect)
                    {
                        // No control exists here in the correct mode, so the extent comes from the
                        // stored location and size.
                        if (MaxWidth < loc.Location.X + loc.Size.Width) { MaxWidth = loc.Location.X + loc.Size.Width; }
                        if (MaxHeight < loc.Location.Y + loc.Size.Height) { MaxHeight = loc.Location.Y + loc.Size.Height; }

                    }
                }

                //draw correct selected ones  over the top

                List<DraggableItemControl> toFront = new List<DraggableItemControl>();
                // Brings the list being edited to the top of the z-order so its items stay
                // clickable where they overlap others. Only one branch can apply because ViewOnly
                // sets at most one flag.
                if (EditFixed)
                {
                    toFront = storyCtrls;
                }
                else if (EditLocations)
                {
                    toFront = UserCtrls;
                }
                else if (EditAnswers)
                {
                    toFront = answerCtrls;
                }
                else if (EditCorrect)
                {
                    toFront = corrCtrls;
                }

                foreach (DraggableItemControl ctrl in toFront)
                {
                    ctrl.BringToFront();
                }


                // The control is reset to MinSize after every rebuild.
                setSize();

                // The cache is rebuilt in the correct mode so the outlines match the current user
                // locations and size.
                if (EditCorrect)
                {
                    resetCacheImg();
                }

                // A fresh sender object and empty args are passed to the layout notification.
                OnLayoutAnswerControl(new object(), EventArgs.Empty);
            }
        }


        #endregion

        #region Edit DragDrops


        //attaches the shared ordinary event handlers for editing the draggables

        private void AddEditHandlers(DraggableItemControl c)
        {
            // Edit handlers cover a full drag: press, move, release.
            c.ItemMouseMove += c_EditMouseMove;
            c.ItemMouseDown += c_EditMouseDown;
            c.ItemMouseUp += c_EditMouseUp;
        }

        //removes the shared ordinary event handlers for editing the draggables
        private void RemoveEditHandlers(DraggableItemControl c)
        {
            // Must be the exact handlers AddEditHandlers attached so the unsubscription takes
            // effect.
            c.ItemMouseMove -= c_EditMouseMove;
            c.ItemMouseDown -= c_EditMouseDown;
            c.ItemMouseUp -= c_EditMouseUp;

        }

        #region Edit Dragging Control
        /// <summary>
        /// Moves the dragged item by the pointer's offset from the press point. Unless Alt is held,
        /// it then snaps the item to each other storyboard, user and answer control, but not to
        /// correct controls. Each neighbour is tested eight times: the left edge of the dragged
        /// item against the neighbour's left and right edges, its top against top and bottom, its
        /// right edge against left and right, and its bottom against top and bottom. Later tests
        /// and later neighbours override earlier snaps.
        /// </summary>
        private void c_EditMouseMove(object sender, MouseEventArgs e)
        {
            //this is where the magic happens

            DraggableItemControl dragControl = sender as DraggableItemControl;

            if (dragControl != null && dragControl.Dragging)
            {
                Log.LogMessage("exam.client.editDDstoryAns", LogLevel.Debug, "dragging item start loc - drag={0} e={1} prev={2}", new object[] { dragControl.Location, e.Location, EditPrevLocation });
                // The control's location plus the pointer delta gives the unsnapped position.
                Point loc = dragControl.Location;
                loc.Offset(e.Location.X - EditPrevLocation.X, e.Location.Y - EditPrevLocation.Y);

                //if we are allowing snapping (don't snap if we're holding down alt)
                if ((ModifierKeys & Keys.Alt) == 0)
                { 
                    // A fresh list is built on each move so the three lists are never changed
                    // while being scanned.
                    var everything = new List<DraggableItemControl>();
                    everything.AddRange(storyCtrls);
                    everything.AddRange(UserCtrls);
                    everything.AddRange(answerCtrls);

                    //go through each current location
                    foreach (DraggableItemControl other in everything)
                    {
                        if (dragControl != other)
                        {


                            // Each band is exclusive at both ends: with an allowance of 5, a
                            // target edge at 100 catches positions 96 to 104.
                            int edge = other.Location.X - StaticValues.snapToGridAllowance;
                            int edge2 = other.Location.X + StaticValues.snapToGridAllowance;
                            //  //check left
                            if (loc.X > edge && loc.X < edge2)
                            {
                                loc.X = other.Location.X;
                            }

                            edge = other.Location.Y - StaticValues.snapToGridAllowance;
                            edge2 = other.Location.Y + StaticValues.snapToGridAllowance;
                            //  //check top
                            if (loc.Y > edge && loc.Y < edge2)
                            {
                                loc.Y = other.Location.Y;
                            }

                            edge = other.Location.X + other.Size.Width - StaticValues.snapToGridAllowance;
                            edge2 = other.Location.X + other.Size.Width + StaticValues.snapToGridAllowance;
                            // check right
                            if (loc.X > edge && loc.X < edge2)
                            {
                                // For example, with an allowance of 5, a neighbour at X 100 that
                                // is 50 wide, and a computed left of 153: 153 lies inside
                                // (145,155), so the left snaps to 150 and the item sits flush
                                // against the neighbour's right edge.
                                loc.X = other.Location.X + other.Size.Width;
                            }

                            edge = other.Location.Y + other.Size.Height - StaticValues.snapToGridAllowance;
                            edge2 = other.Location.Y + other.Size.Height + StaticValues.snapToGridAllowance;
                            //  //check bottom
                            if (loc.Y > edge && loc.Y < edge2)
                            {
                                loc.Y = other.Location.Y + other.Size.Height;
                            }

                            //snap right edges together
                            edge = other.Location.X - StaticValues.snapToGridAllowance;
                            edge2 = other.Location.X + StaticValues.snapToGridAllowance;
                            //  //check left
                            if (loc.X + dragControl.Size.Width > edge)
                            {
                                if (loc.X + dragControl.Size.Width < edge2)
                                {

                                    // Moves the item so its right edge meets the neighbour's left
                                    // edge, which leaves the two flush side by side.
                                    loc.X = other.Location.X - dragControl.Size.Width;
                                }
                            }

                            edge = other.Location.Y - StaticValues.snapToGridAllowance;
                            edge2 = other.Location.Y + StaticValues.snapToGridAllowance;
                            //  //check top
                            if (loc.Y + dragControl.Size.Height > edge)
                            {
                                if (loc.Y + dragControl.Size.Height < edge2)
                                {
                                    loc.Y = other.Location.Y - dragControl.Size.Height;
                                }
                            }

                            edge = other.Location.X + other.Size.Width - StaticValues.snapToGridAllowance;
                            edge2 = other.Location.X + other.Size.Width + StaticValues.snapToGridAllowance;
                            // check right
                            if (loc.X + dragControl.Size.Width > edge)
                            {
                                if (loc.X + dragControl.Size.Width < edge2)
                                {
                                    // Lines up the right edges of the two items.
                                    loc.X = other.Location.X + other.Size.Width - dragControl.Size.Width;
                                }
                            }

                            edge = other.Location.Y + other.Size.Height - StaticValues.snapToGridAllowance;
                            edge2 = other.Location.Y + other.Size.Height + StaticValues.snapToGridAllowance;
                            //  //check bottom
                            if (loc.Y + dragControl.Size.Height > edge)
                            {
                                if (loc.Y + dragControl.Size.Height < edge2)
                                {
                                    // Lines up the bottom edges of the two items.
                                    loc.Y = other.Location.Y + other.Size.Height - dragControl.Size.Height;
                                }
                            }
                        }
                    }
                }

                //need to ensure still within bounds
                loc = DrawingUtils.ValidateLocation(loc, dragControl);

                // The position is checked by ValidateLocation before it is applied, and the item
                // is raised so it draws over everything while moving.
                dragControl.Location = loc;
                dragControl.BringToFront();
                Log.LogMessage("exam.client.editDDstoryAns", LogLevel.Debug, "dragging item end loc={0} val={1}", new object[] { dragControl.Location, dragControl.Value.Location });
            }


        }

        /// <summary>
        /// Only acts if the item already reports Dragging, and records the press point that later
        /// moves are measured from.
        /// </summary>
        private void c_EditMouseDown(object sender, MouseEventArgs e)
        {
            DraggableItemControl dragControl = sender as DraggableItemControl;

            if (dragControl != null && dragControl.Dragging)
            {
                AutoSize = true; //size gets set explicitly in display, but we will autosize temporarily so we
                //can go below the visible size, for drawing offscreen

                EditPrevLocation = e.Location;
            }
        }


        /// <summary>
        /// A right click opens the delete menu for that item. A left release of a drag turns
        /// autosize off again and then either rejects the drop or saves it to the model.
        /// </summary>
        private void c_EditMouseUp(object sender, MouseEventArgs e)
        {
            DraggableItemControl dragControl = sender as DraggableItemControl;

            if (dragControl != null)
            {
                if (e.Button == MouseButtons.Right)
                {
                    // The menu is placed 10 px up and left of the cursor so the pointer starts
                    // inside it; leaving the menu hides it through MouseLeave.
                    ContextMenuStrip = rightClickMenu;
                    deleteItem.Tag = dragControl.Value;
                    rightClickMenu.Show();
                    Point mousePos = new Point(MousePosition.X, MousePosition.Y);
                    mousePos.Offset(-10, -10);
                    rightClickMenu.Location = mousePos;
                }
                else
                if (dragControl.Dragging && e.Button == MouseButtons.Left)
                {
                    // Turning autosize off restores the fixed size set in DisplayControl.
                    AutoSize = false;
                    Log.LogMessage("exam.client.editDDstoryAns", LogLevel.Debug, "finish dragging item stloc={0} - {1}", new object[] { dragControl.Location, e.Location });

                    //generate the modified  item
                    ItemLocation newLoc = dragControl.Value;
                    if (newLoc != null)
                    {
                        // Every item in the answer goes to the intersection check together with
                        // the dragged item's own value.
                        var ignoreList = new List<ItemLocation>(_answer.Answers);
                        ignoreList.AddRange(_answer.UserAnswers);
                        ignoreList.AddRange(_answer.CorrectAnswers);
                        ignoreList.AddRange(_answer.Storyboard);

                        // Holding Alt skips the overlap check, so items may be dropped on top of
                        // others.
                        if ((ModifierKeys & Keys.Alt) == 0)
                        {
                            //detect collisions
                            if (DrawingUtils.CheckForAnyIntersection(dragControl.Bounds, dragControl.Value, ignoreList))
                            {
                                // newLoc has not been changed yet, so rebuilding from the model
                                // puts the rejected item back where it was stored.
                                Display();
                                return;
                            }
                        }
                        ignoreList.Clear();

                        // Moving a user location carries along the first correct answer that sat
                        // on it. This has to run before newLoc.Location is overwritten, because
                        // the match uses the old location.
                        if (dragControl.itemType == DraggableType.USER)
                        {
                            for (int i = 0; i < _answer.CorrectAnswers.Count; i++)
                            {
                                if (_answer.CorrectAnswers[i].Location == newLoc.Location)
                                {
                                    _answer.CorrectAnswers[i].Location =  dragControl.Location;
                                    break;
                                }
                            }
                        }

                        // The drop is written to the model only after every check has passed.
                        newLoc.Location = dragControl.Location;

                        //after adding items, check min size and redraw
                        //also, datastring update handles updating choices/correctness


                  
                        calcMinSize();
                        // MinimumSize follows the recomputed minimum so the control can grow to
                        // take in the dropped item.
                        MinimumSize = _answer.MinSize;
                        // The changed answer is then written to the store.
                        _answer.updateMeInStore();


                    }


                }
            }


        }



        #endregion

        #endregion

        #region Correct DragDrops

        //attaches the shared ordinary event handlers for editing the draggables

        private void AddCorrectHandlers(DraggableItemControl c)
        {
            // Attached to answers and correct answers in the correct mode only.
            c.ItemMouseMove += c_CorrMouseMove;
            c.ItemMouseDown += c_CorrMouseDown;
            c.ItemMouseUp += c_CorrMouseUp;
        }

        //removes the shared ordinary event handlers for editing the draggables
        private void RemoveCorrectHandlers(DraggableItemControl c)
        {
            // Must match AddCorrectHandlers exactly so the handlers really come off.
            c.ItemMouseMove -= c_CorrMouseMove;
            c.ItemMouseDown -= c_CorrMouseDown;
            c.ItemMouseUp -= c_CorrMouseUp;

        }


        #region Correct sizing Dragging Control
        /// <summary>
        /// Same delta-based move as the edit mode, but only for the left button and without
        /// snapping, since the drop target decides the final place.
        /// </summary>
        private void c_CorrMouseMove(object sender, MouseEventArgs e)
        {
            //this is where the magic happens

            DraggableItemControl dragControl = sender as DraggableItemControl;

            if (dragControl != null && dragControl.Dragging && e.Button == MouseButtons.Left)
            {
                Log.LogMessage("exam.client.editDDstorycorr", LogLevel.Debug, "dragging item start loc={0} - {1}", new object[] { dragControl.Location, e.Location });
                Point loc = dragControl.Location;
                loc.Offset(e.Location.X - CorrPrevLocation.X, e.Location.Y - CorrPrevLocation.Y);


                //need to ensure still within bounds
                dragControl.Location = DrawingUtils.ValidateLocation(loc, dragControl);
                dragControl.BringToFront();

                Log.LogMessage("exam.client.editDDstorycorr", LogLevel.Debug, "dragging item end loc={0}", new object[] { dragControl.Location });
            }


        }

        /// <summary>
        /// Creates the item's placeholder for the drag, then stores the press point and the start
        /// location so the release can measure the move and restore the item.
        /// </summary>
        private void c_CorrMouseDown(object sender, MouseEventArgs e)
        {
            DraggableItemControl dragControl = sender as DraggableItemControl;

            if (dragControl != null && dragControl.Dragging  && e.Button == MouseButtons.Left)
            {
                dragControl.GeneratePlaceholder();

                CorrPrevLocation = e.Location;
                originalLocation = dragControl.Location;
            }
        }


        //creates and destroys the correct locations
        private void c_CorrMouseUp(object sender, MouseEventArgs e)
        {
            {
                // A right click deletes only correct answers, so answers cannot be removed from
                // this mode. A left release applies the final move and then looks for a
                // user-location rectangle that the item overlaps.
                var dragControl = sender as DraggableItemControl;

                if (dragControl != null)
                {
                    if (e.Button == MouseButtons.Right && dragControl.itemType == DraggableType.CORRECT)
                    {
                        ContextMenuStrip = rightClickMenu;
                        deleteItem.Tag = dragControl.Value;
                        rightClickMenu.Show();
                        Point mousePos = new Point(MousePosition.X, MousePosition.Y);
                        mousePos.Offset(-10, -10);
                        rightClickMenu.Location = mousePos;
                    }
                    else
                    if (dragControl.Dragging && e.Button == MouseButtons.Left)
                    {
                        Point loc = dragControl.Location;
                        // The final position is computed the same way as in c_CorrMouseMove, so
                        // the release point counts even without a last move event.
                        loc.Offset(e.Location.X - CorrPrevLocation.X, e.Location.Y - CorrPrevLocation.Y);
                        //need to ensure still within bounds
                        dragControl.Location = DrawingUtils.ValidateLocation(loc, dragControl);

                        bool created = false;
                        // Only the first overlapped rectangle is handled: created is always true
                        // by the end of that block, so the loop breaks there.
                        foreach (Rectangle userRect in userLocations)
                        {
                            if (userRect.IntersectsWith(dragControl.Bounds))
                            {
                                //are we moving a correct tag? remove it if we are.
                                foreach (DraggableItemControl corr in corrCtrls)
                                {
                                    // A correct answer dragged away from its own rectangle is
                                    // removed here and recreated on the new one below. The foreach
                                    // breaks right after the removal, so the changed list is not
                                    // enumerated further.
                                    if (corr == dragControl && corr.Location != userRect.Location)
                                    {
                                        removeCorrectAns(corr);
                                        break;
                                    }
                                }


                                // An index loop is used because removeCorrectAns shrinks
                                // corrCtrls. After a removal the index stays put and the count is
                                // refreshed. For example, with three other entries on the target
                                // where the first satisfies itemMatches, the first is kept and the
                                // other two are removed.
                                int i = 0;
                                int count = corrCtrls.Count;
                                while (i < count)
                                {
                                    if (corrCtrls[i] != dragControl // don't test ourselves for intersecting
                                        && corrCtrls[i].Location == userRect.Location) //if we are equal to a fixed one themselves
                                    {
                                        //if there is already an identical answer present, don't kill it
                                        if (!created && corrCtrls[i].itemMatches(dragControl.Value))
                                        {
                                            created = true;
                                        }
                                        else
                                        {
                                            removeCorrectAns(corrCtrls[i]);
                                            count = corrCtrls.Count;
                                            continue;
                                        }
                                    }
                                    i++;
                                }


                                //still no matching location, add a correct answer
                                if (created == false)
                                {

                                    // No entry was kept, so a new correct answer is made on the
                                    // rectangle from the dragged item's value.
                                    generateCorrectAns(dragControl, userRect);
                                    created = true;
                                }

                                if (created == true)
                                {
                                    break;
                                }
                            }
                        }

                        // The placeholder from mouse-down is closed before the final position is
                        // settled.
                        dragControl.closePlaceholder();

                        // Answers always go back to where they started, because the correct answer
                        // is a separate entry. Any item that landed on no user location goes back
                        // as well.
                        if (!created || dragControl.itemType == DraggableType.ANSWER) //if we ended a user answer over disallowed space, retreat
                        {
                            dragControl.Location = originalLocation; //put back to original position
                        }

                    }

                }
            }

        }

        /// <summary>
        /// Removes the entry from the model, from the tracking list and from the surface, in that
        /// order.
        /// </summary>
        private void removeCorrectAns(DraggableItemControl corr)
        {
            _answer.removeCorrectAnswer(corr.Value);
            corrCtrls.Remove(corr);
            Controls.Remove(corr);
        }


        private void generateCorrectAns(DraggableItemControl sender, Rectangle user)
        {
            // The new entry takes its position and size from the user-location rectangle and its
            // text and image ID from the dragged item, so it fills the target exactly.
            ItemLocation key = new ItemLocation(_answer.massStore, new Point(user.Location.X, user.Location.Y), new Size(user.Size.Width, user.Size.Height), sender.Value.Text, sender.Value.ImageID);
            DraggableItemControl corrLocCtrl = new DraggableItemControl(
                  _answer.massStore, key, DraggableType.CORRECT,
                  true, true,
                  1.0f, Font);
      
            // The model, the tracking list and the surface are all updated before ItemUpdate saves
            // the question and calls Display.
            _answer.addCorrectAnswer(key);
            corrCtrls.Add(corrLocCtrl);
            Controls.Add(corrLocCtrl);

            ItemUpdate();



            Invalidate(); //when we finish, lets draw over the top..
        }


        /// <summary>
        /// Saves the whole question, not just the answer, and then calls the inherited Display.
        /// </summary>
        void ItemUpdate()
        {
            //will change the correct ans map etc
            _question.updateMeInStore();
            Display();
        }


        #endregion
        #endregion


        #region delete item

        /// <summary>
        /// Leaving the menu closes it and drops the item held in its Tag.
        /// </summary>
        private void rightClickMenu_MouseLeave(object sender, EventArgs e)
        {
            HideContextMenu();
        }

        /// <summary>
        /// Clearing the Tag means a later Delete click without a fresh right click removes nothing.
        /// </summary>
        void HideContextMenu()
        {

            ContextMenuStrip = null;
            deleteItem.Tag = null;
            rightClickMenu.Hide();
        }


        /// <summary>
        /// Sends the removal to whichever list the current mode edits: correct answers go straight
        /// to the model, and the other modes go through their edit panels, which only exist after
        /// GetEditPanels. With no mode set nothing is removed, but ItemUpdate still saves and
        /// redisplays.
        /// </summary>
        void deleteTool_Click(object sender, EventArgs e)
        {

            if (deleteItem.Tag is ItemLocation)
            {
                if (EditCorrect)
                {
                    _answer.removeCorrectAnswer((ItemLocation)deleteItem.Tag);
                }
                else if (EditLocations)
                {
                    editPanelLocations.removeLocationItem((ItemLocation)deleteItem.Tag);
                }
                else if (EditFixed)
                {
                    editPanelStory.removeStoryItem((ItemLocation)deleteItem.Tag);
                }
                else if (EditAnswers)
                {
                    editPanelAnswers.removeAnswerItem((ItemLocation)deleteItem.Tag);
                }

                ItemUpdate();
            }

        }




        #endregion

        #region Misc


        /// <summary>
        /// Disposes the designer container, if set, before the base disposal.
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
        /// AutoSize starts off so setSize controls the size; the VisibleChanged hook is what hooks
        /// the parent's resize and redisplays.
        /// </summary>
        private void InitializeComponent()
        {
            SuspendLayout();
            AutoScaleMode = AutoScaleMode.None;
            AutoSize = false;
            Location = new Point(3, 3);
            Name = "EditDragDropCtrl";
            Size = new Size(150, 150);
            VisibleChanged += DragDropEdit_VisibleChanged;
            ResumeLayout(false);
            PerformLayout();
        }


        #endregion


    }
}
