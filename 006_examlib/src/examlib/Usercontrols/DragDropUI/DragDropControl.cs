/*
 * Shows a drag-and-drop question made of storyboard boxes as a backdrop, answer tiles to pick
 * from, and user slots that receive what the examinee drops. setQuestionToDisplay accepts only
 * DragDrop answer details. DisplayControl then rebuilds every child control, scaling the whole
 * layout down when the parent's answer area is smaller than the question's minimum size. Answer
 * and user items get mouse handlers: a drag moves the tile on screen, and on release its content
 * goes into the first user slot it overlaps while the tile snaps back to where it started.
 * lockDisplayforMarking freezes dragging and keeps a flag for items added later.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;
using examdata;
using examdata.client.examProperties.answers;
using examdata.client.examProperties;
using ClientExam;
using examlib.Usercontrols;
using examlib.UserControls.Draggable;
using utils;

namespace examlib.UserControls.DragDropUI
{
    public class DragDropControl : CustomUserControl
    {
        /// <summary>
        /// Child items grouped by role and refilled on each DisplayControl; only
        /// UserLocNonDragItems are tested as drop targets and outlined in Paint.
        /// </summary>
        protected List<DraggableItemControl> AnswerDraggableItems = new List<DraggableItemControl>();
        protected List<DraggableItemControl> UserLocNonDragItems = new List<DraggableItemControl>();
        protected List<DraggableItemControl> StoryBoardItems = new List<DraggableItemControl>();

        /// <summary>
        /// Holds the same object as _question.answerDetail, already cast to DragDrop.
        /// </summary>
        protected DragDrop _answer;

        /// <summary>
        /// Set by lockDisplayforMarking so that AddHandlers can also disable dragging on items
        /// created after the lock.
        /// </summary>
        private bool lockDisplay4Mark = false;


        public DragDropControl()
        {
            InitializeComponent();
            this.Name = "DragDropStoryboardControl";
        }


        internal override string HowToStr()
        {
            return ClientShell.getLanguagePhrase("Drag the answers between colored boxes until you are happy with the answer.");

        }
        internal override void OnScroll(object sender, ScrollEventArgs e)
        {
        }

        #region display
        /// <summary>
        /// A question whose answer detail is not DragDrop is ignored, and the previous question
        /// stays shown.
        /// </summary>
        protected override void setQuestionToDisplay(examdata.client.examProperties.Question value)
        {
            if (value.answerDetail is DragDrop)
            {
                _question = value;
                _answer = (DragDrop)_question.answerDetail;
                UpdateLayout();
                Display();
            }
        }
        protected override void DisplayControl()
        {
            if (_question != null)
            {
                // Lists and Controls are emptied first so that a repeated display does not stack
                // duplicate items; the old controls are removed here, not disposed.
                StoryBoardItems.Clear();
                UserLocNonDragItems.Clear();
                AnswerDraggableItems.Clear();
                Controls.Clear();
                Size ansSize = _answer.MinSize;

                // Reset to 1 on every display, so the scale can only shrink the layout and never
                // enlarges it.
                displayScale = 1.0;
                if (parentCtrl != null)
                {

                    // check if ok
                    if (parentCtrl.WidthAnswer < ansSize.Width ||
                        parentCtrl.HeightAnswer < ansSize.Height)
                    {
                        // The smaller ratio keeps the aspect ratio: a 800x600 minimum in a 400x450
                        // area gives ratios 0.5 and 0.75, so the scale is 0.5 and the size becomes
                        // 400x300.
                        double ratioW, ratioH;
                        ratioW = (double)parentCtrl.WidthAnswer / (double)ansSize.Width;
                        ratioH = (double)parentCtrl.HeightAnswer / (double)ansSize.Height;
                        if (ratioW < ratioH)
                            displayScale = ratioW;
                        else
                            displayScale = ratioH;
                        ansSize = new Size((int)(ansSize.Width * displayScale), (int)(ansSize.Height * displayScale));

                        // resize the background image
                        if (BackgroundImage != null)
                        {
                            Size tmpImageSize = new Size((int)(BackgroundImage.Width * displayScale),
                                (int)(BackgroundImage.Height * displayScale));
                            // Scaled by the same factor so the backdrop lines up with the scaled
                            // item positions.
                            BackgroundImage = DrawingUtils.resizeImage(BackgroundImage, tmpImageSize);
                        }

                    }
                }
                this.MinimumSize = ansSize;
                this.Size = this.MinimumSize;
                // Each item receives this font and scales it again by displayScale.
                this.Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
                this.BackColor = _answer.BackColor;

                // User slots are added before answer tiles, and storyboard boxes are pushed to the
                // back of the z-order below, so boxes never cover the items placed over them.
                addUserAnswers(_answer.UserAnswers);
                addAnswers(_answer.Answers);

                if (_answer.Storyboard != null)
                {
                    foreach (var item in _answer.Storyboard)
                    {
                        DraggableItemControl dic = new DraggableItemControl(((DragDrop)_answer).massStore, item, DraggableType.BACKGROUND, false, false, displayScale, Font);
                        dic.ForeColor = _answer.ForeColor;
                        this.Controls.Add(dic);
                        this.Controls.SetChildIndex(dic, this.Controls.Count - 1);
                        StoryBoardItems.Add(dic);
                        // MaxWidth and MaxHeight keep the furthest right and bottom edges reached
                        // by any item.
                        MaxWidth = MaxWidth < dic.Right ? dic.Right : MaxWidth;
                        MaxHeight = MaxHeight < dic.Bottom ? dic.Bottom : MaxHeight;
                    }
                }
            }
            // Raised even when no question is set.
            OnLayoutAnswerControl(new object(), new EventArgs());
        }



        /// <summary>
        /// User slots are the drop targets; each takes the answer foreground colour and the drag
        /// handlers, though an empty slot is created non-draggable.
        /// </summary>
        protected void addUserAnswers(List<ItemLocation> UserAnswers)
        {
            foreach (var item in UserAnswers)
            {
                DraggableItemControl dic = new DraggableItemControl(_question.answerDetail.massStore, item, DraggableType.USER, false, false, displayScale, Font);
                dic.ForeColor = _question.answerDetail.ForeColor;
                Controls.Add(dic);
                AddHandlers(dic);
                UserLocNonDragItems.Add(dic);
                MaxWidth = dic.Right > MaxWidth ? dic.Right : MaxWidth;
                MaxHeight = dic.Bottom > MaxHeight ? dic.Bottom : MaxHeight;
            }
        }
        /// <summary>
        /// Answer tiles are drag sources; dropping one fills a slot but leaves the tile itself
        /// unchanged, because swapItemObj rewrites only USER items.
        /// </summary>
        protected void addAnswers(List<ItemLocation> Answers)
        {
            foreach (var item in Answers)
            {
                DraggableItemControl dic = new DraggableItemControl(_question.answerDetail.massStore, item, DraggableType.ANSWER, false, false, displayScale, Font);

                Controls.Add(dic);
                AddHandlers(dic);
                AnswerDraggableItems.Add(dic);
                MaxWidth = dic.Right > MaxWidth ? dic.Right : MaxWidth;
                MaxHeight = dic.Bottom > MaxHeight ? dic.Bottom : MaxHeight;
            }
        }


        #endregion


        /// <summary>
        /// When marking is locked the new item is made non-draggable, yet the handlers are still
        /// attached.
        /// </summary>
        private void AddHandlers(DraggableItemControl c)
        {
            if (lockDisplay4Mark)
            {
                c.Draggable = false;
            }
            c.ItemMouseMove += new MouseEventHandler(c_ItemMouseMove);
            c.ItemMouseDown += new MouseEventHandler(c_ItemMouseDown);
            c.ItemMouseUp += new MouseEventHandler(c_ItemMouseUp);
        }

        #region dragging

        /// <summary>
        /// previousLocation is the grab point inside the item and originalLocation the item's
        /// position in this control, both captured on mouse down.
        /// </summary>
        private Point previousLocation = new Point(-1, -1);
        private Point originalLocation = new Point(-1, -1);
        /// <summary>
        /// e.Location is relative to the item, which moves with the cursor, so its offset from the
        /// grab point is the distance to move: grabbed at (10,5), a move reported at (14,7) shifts
        /// the item by (4,2), which puts the cursor back on the grab point.
        /// </summary>
        void c_ItemMouseMove(object sender, MouseEventArgs e)
        {
            var draggWin = sender as DraggableItemControl;

            if (draggWin != null)
            {
                if (draggWin.Dragging)
                {
                    Log.LogMessage("exam.client.DDsuper", LogLevel.INFO,
                        "dragging item start loc=" + draggWin.Location.ToString());
                    Point tmpP = draggWin.Location;
                    tmpP.Offset(e.Location.X - previousLocation.X, e.Location.Y - previousLocation.Y);
                    draggWin.Location = ValidateLocation(tmpP, draggWin);
                    // Brought to the front so the tile is drawn over slots and the placeholder
                    // while it moves.
                    draggWin.BringToFront();
                    Log.LogMessage("exam.client.DDsuper", LogLevel.INFO,
                        "dragging item start loc=" + draggWin.Location.ToString());
                }
            }
        }
        void c_ItemMouseDown(object sender, MouseEventArgs e)
        {
            DraggableItemControl dragWin = sender as DraggableItemControl;
            // The item's own OnMouseDown sets Dragging before raising this event, so only
            // draggable items start a drag; a copy is left at the start position meanwhile.
            if (dragWin != null && dragWin.Dragging)
            {
                dragWin.GeneratePlaceholder();
                previousLocation = e.Location;
                originalLocation = dragWin.Location;
            }
        }
        /// <summary>
        /// The item raises this before clearing its Dragging flag, which is why the check below
        /// still sees the drag.
        /// </summary>
        void c_ItemMouseUp(object sender, MouseEventArgs e)
        {
            if (!LockedNoMoreAnswers)
            {
                DraggableItemControl dragItem = sender as DraggableItemControl;
                if (dragItem != null && dragItem.Dragging)
                {
                    Log.LogMessage("exam.client.DDsuper", LogLevel.INFO,
                        "dragItem bounds=" + dragItem.Bounds.ToString());
                    // The first user slot whose bounds overlap the dropped item takes the
                    // exchange; the item itself is excluded because it may be a user slot too.
                    foreach (var item in UserLocNonDragItems)
                    {
                        Log.LogMessage("exam.client.DDsuper", LogLevel.INFO,
                            "r bounds=" + item.Bounds.ToString());
                        if (dragItem.Bounds.IntersectsWith(item.Bounds) && item != dragItem)
                        {
                            item.swapItemObj(dragItem);
                            break;
                        }
                    }
                    // The dragged control always returns to its start; only item contents move, so
                    // the arrangement of boxes never changes.
                    dragItem.closePlaceholder();
                    dragItem.Location = originalLocation;

                }
            }
        }

        /// <summary>
        /// Keeps the item fully inside its parent: with a parent 400 wide and an item 100 wide, X
        /// 350 becomes 300 and X -20 becomes 0.
        /// </summary>
        private Point ValidateLocation(Point p, Control sender)
        {
            Control bounds = sender.Parent;

            if (p.X < 0) p.X = 0;
            if (p.Y < 0) p.Y = 0;
            if (p.X + sender.Width > bounds.Width) p.X = bounds.Width - sender.Width;
            if (p.Y + sender.Height > bounds.Height) p.Y = bounds.Height - sender.Height;

            return p;
        }
        #endregion



        /// <summary>
        /// Hidden user slots are still marked by a 2-pixel frame inset by one pixel, so the drop
        /// area stays visible.
        /// </summary>
        protected void DragDropBackgroundControl_Paint(object sender, PaintEventArgs e)
        {
            foreach (var item in UserLocNonDragItems)
            {
                if (!item.Visible)
                {
                    Rectangle r = item.Bounds;
                    r.Inflate(-1, -1);
                    e.Graphics.DrawRectangle(new Pen(Theme.DragDropUserCol, 2), r);
                }
            }
        }

        protected override void UpdateLayoutControl()
        {
        }
        #region denote correct answer
        /// <summary>
        /// Sets Draggable on every DraggableItemControl child to the opposite of lockDisplay, then
        /// stores the flag for items added afterwards.
        /// </summary>
        internal override void lockDisplayforMarking(bool lockDisplay)
        {
            foreach (var item in Controls)
            {
                var c = item as DraggableItemControl;
                if (c != null)
                {
                    c.Draggable = !lockDisplay;
                }
            }
            lockDisplay4Mark = lockDisplay;
        }

        #endregion


        protected override void ControlShutDown()
        {
            // Enumerates a copy of Controls because removing items from the collection while
            // iterating it directly would break the enumeration.
            foreach (var item in new System.Collections.ArrayList(Controls))
            {
                if (item is DraggableItemControl)
                {
                    Controls.Remove((Control)item);
                    ((DraggableItemControl)item).Dispose();
                }
            }
        }

        private IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// AutoScaleMode None stops the system font from rescaling the sizes computed in
        /// DisplayControl; the Paint handler draws the outlines of hidden slots.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.None;
            this.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.MinimumSize = new Size(150, 150);
            this.Paint += new PaintEventHandler(this.DragDropBackgroundControl_Paint);
            this.ResumeLayout(false);
        }
    }
}
