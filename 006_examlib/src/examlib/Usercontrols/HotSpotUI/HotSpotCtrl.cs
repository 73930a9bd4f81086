/*
 * Shows a hotspot question as a panel with an optional background picture and lets the candidate
 * answer by clicking on it. Answer polygons and clicked points are kept in unscaled picture
 * coordinates. DisplayControl shrinks the picture to the space the parent offers and stores the
 * ratio in displayScale; painting multiplies by that ratio and click handling divides by it. In
 * the drawn modes a click toggles the answer polygons it falls in. In None mode each left click
 * stores a point and selects the areas it hits, and a right-click menu deletes a point and
 * rebuilds the selection from the points that remain.
 */
using ClientExam;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.Usercontrols;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace examlib.UserControls.HotSpotUI
{
    public class HotSpotCtrl : CustomUserControl
    {        
        // "global" variables
        protected HotSpot _answer;

        private ContextMenuStrip rightClickMenu;
        private ToolStripMenuItem deleteItem;
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Docked to fill the control; it receives clicks and painting and, from DisplayControl on,
        /// holds the background picture.
        /// </summary>
        protected MyPanel backPanel;

        /// <summary>
        /// Stored point picked by a right click for deletion, in unscaled coordinates. Point.Empty
        /// stands for none, so a stored point at exactly (0,0) is never drawn highlighted or
        /// deleted.
        /// </summary>
        private Point highlightPoint = Point.Empty;

        public HotSpotCtrl()
        {
            // InitializeComponent creates backPanel, so it must run before AddPaintHandler
            // subscribes to that panel's Paint event.
            InitializeComponent();

            DoubleBuffered = true;
            var x = this.Handle; // otherwise Taskbar puts a gap before this control.
            AddPaintHandler();
        }               

        #region virtual methods
        internal override String HowToStr()
        {
            return ClientShell.getLanguagePhrase("Click to mark your answer");
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "sender", Justification="no use")]
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "e", Justification="no use")]
        internal override void OnScroll(object sender, ScrollEventArgs e)
        {
        }
        #endregion

        #region Locate in parent
        /// <summary>
        /// Clamps a top-left location so sender stays inside its parent, whose value must not be
        /// null. Example: with a parent 100 wide and a sender 30 wide, p.X 90 becomes 70. Left and
        /// top are clamped first, so a sender larger than its parent ends at a negative position.
        /// </summary>
        Point ValidateLocation(Point p, Control sender)
        {
            Control c= sender.Parent;
            
            if (p.X < 0) // left
            {
                p.X = 0;
            }
            if (p.Y < 0) // top
            {
                p.Y = 0;
            }
            if ((p.X + sender.Width) > c.Width) // right
            {
                p.X = c.Width - sender.Width;
            }
            if ((p.Y + sender.Height) > c.Height) // bottom
            {
                p.Y = c.Height - sender.Height;
            }
            return p;
        }
        #endregion

        #region Calc min size
        /// <summary>
        /// Computes the smallest size that holds the background picture and the farthest vertex of
        /// every answer polygon, and stores it in _answer.MinSize, which DisplayControl falls back
        /// on when the panel has no picture.
        /// </summary>
        public override void calcMinSize()
        {
            Size minSize = new Size(0, 0);

            // UInt32.MaxValue marks that no background picture is set; only otherwise is the
            // picture fetched to read its size.
            if (_answer.getBackgroundImageID() != UInt32.MaxValue)
            {
                Size bgSize = _answer.getBackgroundImage().Size;
                if (bgSize.Width > minSize.Width)
                {
                    minSize.Width = bgSize.Width;
                }
                if (bgSize.Height > minSize.Height)
                {
                    minSize.Height = bgSize.Height;
                }
            }

            for (int i = 0; i < _answer.AnswerCount; i++)
            {
                ItemArea ia = _answer.getAnswer(i);

                float maxX = 0;
                float maxY = 0;
                if (ia.selectArea != null)
                {
                    foreach (System.Drawing.PointF p in ia.selectArea)
                    {
                        if (maxX < p.X)
                        {
                            maxX = p.X;
                        }
                        if (maxY < p.Y)
                        {
                            maxY = p.Y;
                        }
                    }
                }
                // Widening happens only when a vertex lies past the current size; adding 1 before
                // truncating makes the farthest vertex's pixel fit, e.g. maxX 199.5 gives width
                // 200 and maxX 200 gives 201.
                if (maxX > minSize.Width)
                {
                    minSize.Width = (int)(maxX + 1);
                }
                if (maxY > minSize.Height)
                {
                    minSize.Height = (int)(maxY + 1);
                }
            }

            _answer.MinSize = minSize;
        }
        #endregion

        /// <summary>
        /// Virtual and called from the constructor, so an override runs before the derived class's
        /// constructor body and can rely only on what InitializeComponent set up.
        /// </summary>
        protected virtual void AddPaintHandler()
        {
            backPanel.Paint += backgroundPanel_Paint;
        }

        #region CustomUserControl Methods

        /// <summary>
        /// A question whose answer detail is not a HotSpot is ignored, leaving the previous
        /// question shown; a null value throws on the type test.
        /// </summary>
        protected override void setQuestionToDisplay(Question value)
        {
            if (value.answerDetail is HotSpot)
            {
                _question = value;
                _answer = (HotSpot)_question.answerDetail;
                UpdateLayout();
                Display();
            }
        }

        protected override void UpdateLayoutControl()
        {
            Question quest = QuestionToDisplay;
        }

        /// <summary>
        /// Moves the control's background picture onto backPanel, shrinks it to fit the parent's
        /// answer area if needed, sizes the control to the result, rebuilds the delete menu and
        /// repaints.
        /// </summary>
        protected override void DisplayControl()
        {
            backPanel.BackgroundImage = BackgroundImage;
            // The panel draws the picture from now on, so the control's own background is cleared;
            // ImageLayout.None keeps it unstretched at the top left, lined up with polygon
            // coordinates scaled by displayScale.
            BackgroundImage = null;
            backPanel.BackgroundImageLayout = ImageLayout.None;

            Size size = _answer.MinSize;
            if (backPanel.BackgroundImage != null)
            {
                size = backPanel.BackgroundImage.Size;
            }           
            
            double displayScale = 1;
            // The picture is only ever shrunk: scaling happens when the answer area is smaller in
            // either direction, and the smaller ratio is taken so both sides fit with the aspect
            // kept. Example: 800x600 in a 400x500 area gives ratios 0.5 and 0.833, so scale 0.5
            // and size 400x300.
            if (parentCtrl != null && (parentCtrl.WidthAnswer < size.Width || parentCtrl.HeightAnswer < size.Height))
            {
                double wDisplayScale = (double)parentCtrl.WidthAnswer / size.Width;
                double hDisplayScale = (double)parentCtrl.HeightAnswer / size.Height;

                if (wDisplayScale < hDisplayScale)
                {
                    displayScale = wDisplayScale;
                }
                else
                {
                    displayScale = hDisplayScale;
                }
                size = new Size((int)((double)size.Width * displayScale), (int)((double)size.Height * displayScale));
                if (backPanel.BackgroundImage != null)
                {
                    backPanel.BackgroundImage = DrawingUtils.resizeImage(backPanel.BackgroundImage, size);
                }
            }
            this.displayScale = displayScale;
            MinimumSize = size;

            Size = MinimumSize;

            BackColor = _answer.BackColor;
            backPanel.BackColor = BackColor;

            Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
            backPanel.Font = Font;

            // The menu and its item are created anew on every display, each with its own Click and
            // MouseLeave handlers; the menu is attached to the control only while a point is
            // highlighted.
            rightClickMenu = new ContextMenuStrip();
            deleteItem = new ToolStripMenuItem();
            rightClickMenu.Items.AddRange(new ToolStripItem[] {
                deleteItem });

            rightClickMenu.Size = new Size(153, 48);

            deleteItem.Size = new Size(152, 22);
            deleteItem.Text = ClientShell.getLanguagePhrase("Delete");
            deleteItem.Click += deleteItem_Click;

            rightClickMenu.MouseLeave += rightClickMenu_MouseLeave;

            OnLayoutAnswerControl(new object(), EventArgs.Empty);
            backPanel.Invalidate();
        }

        protected override void ControlShutDown()
        {
        }

        /// <summary>
        /// Disabling stops clicks and also changes painting: in None mode the chosen-area outlines
        /// are drawn only while Enabled is false.
        /// </summary>
        internal override void lockDisplayforMarking(Boolean lockDisplay)
        {
            Enabled = !lockDisplay;
        }

        #endregion

        #region Handling the dynamic mouse click context menu
        /// <summary>
        /// Draws each answer polygon as hotSpotMode asks, then a two-colour border around every
        /// area the user has chosen, and in None mode an X at each stored point plus the
        /// highlighted one. Any exception is logged and its text painted in red instead.
        /// </summary>
        public void backgroundPanel_Paint(object sender, PaintEventArgs e)
        {
            try
            {
                for (int i = 0; i < _answer.AnswerCount; i++)
                {
                    ItemArea itemArea = _answer.getAnswer(i);

                    if (itemArea != null && itemArea.selectArea != null && itemArea.selectArea.Length > 0)
                    {
                        // Set hotspot area to be displayed
                        PointF[] displayArea = new PointF[itemArea.selectArea.Length];
                        for (int j = 0; j < itemArea.selectArea.Length; j++)
                        {
                            // Vertices are scaled into display pixels, e.g. (100,50) at scale 0.5
                            // becomes (50,25); None matches no case below, so in that mode the
                            // areas stay invisible.
                            displayArea[j] = new PointF(itemArea.selectArea[j].X * (float)displayScale, itemArea.selectArea[j].Y * (float)displayScale);
                        }
                        // Go paint it, or not below...
                        switch (_answer.hotSpotMode)
                        {
                            case HotspotDrawMode.OutLine:
                                {
                                    using (Pen selectPen = new Pen(Theme.DragDropUserCol))
                                    {
                                        e.Graphics.DrawPolygon(selectPen, displayArea);
                                    }
                                    break;
                                }
                            case HotspotDrawMode.Filled:
                                {
                                    using (System.Drawing.Brush fillBrush = new SolidBrush(Theme.DragDropUserCol))
                                    {
                                        e.Graphics.FillPolygon(fillBrush, displayArea);
                                    }
                                    break;
                                }
                        }

                        // Handling the display of correct answers after "candidate has marked all answers".
                        if (Enabled && _answer.hotSpotMode == HotspotDrawMode.None)
                        {
                            // In None mode with the control enabled and still answering, chosen
                            // areas stay hidden; once locked for marking, Enabled is false and the
                            // outlines below show which areas the stored points hit.
                            continue; // the only place of this scenario, accept skiping the rest
                        }
                        if (_answer.UserAnswersContains(i))
                        {
                            // first pen
                            using (Pen correctAnswerPen1 = new Pen(Theme.HotSpotCorrectCol1, 4))
                            {
                                e.Graphics.DrawPolygon(correctAnswerPen1, displayArea);
                            }
                            
                            // second pen - marked corect answer
                            using (Pen correctAnswerPen2 = new Pen(Theme.HotSpotCorrectCol2, 4))
                            {
                                correctAnswerPen2.DashPattern = new float[] { 4, 3 };
                                e.Graphics.DrawPolygon(correctAnswerPen2, displayArea);
                            }
                        }
                    }
                }

                // handle X corrects mark drawing
                if (_answer.hotSpotMode == HotspotDrawMode.None && _answer.hasSelectedPoints())
                {
                    // Points are drawn only in None mode, the only mode in which clicks store
                    // them.
                    for (int i = 0; i < _answer.getSelectedPointCount(); i++)
                    {
                        Point cursorPos = _answer.getSelectedPoint(i);

                        float hotspotAnswerPointX = cursorPos.X * (float)displayScale;
                        float hotspotAnswerPointY = cursorPos.Y * (float)displayScale;

                        // first helping cross
                        using (Pen hotSpotCursorPen1 = new Pen(new SolidBrush(Theme.HotSpotCorrectCol1), 2))
                        {
                            // This pair of strokes runs from the point 10 pixels to the lower and
                            // upper left, and the second pair runs to the right; together they
                            // form an X 20 pixels across whose size does not scale.
                            e.Graphics.DrawPolygon(hotSpotCursorPen1, new PointF[] {
                                new PointF(hotspotAnswerPointX, hotspotAnswerPointY),       new PointF(hotspotAnswerPointX-10, hotspotAnswerPointY+10),
                                new PointF(hotspotAnswerPointX, hotspotAnswerPointY),       new PointF(hotspotAnswerPointX-10, hotspotAnswerPointY-10)});
                        }
                        // second helping cross
                        using (Pen hotSpotCursorPen2 = new Pen(new SolidBrush(Theme.HotSpotCorrectCross2), 2))
                        {
                            e.Graphics.DrawPolygon(hotSpotCursorPen2, new PointF[] {
                                new PointF(hotspotAnswerPointX, hotspotAnswerPointY),       new PointF(hotspotAnswerPointX+10, hotspotAnswerPointY-10),
                                new PointF(hotspotAnswerPointX, hotspotAnswerPointY),       new PointF(hotspotAnswerPointX+10, hotspotAnswerPointY+10)});
                        }
                        
                    }
                    // The highlight is drawn last, over the left half of that point's X in its own
                    // colour, while the delete menu is open.
                    if (!highlightPoint.IsEmpty)
                    {
                        float hotspotHighLightPointX = highlightPoint.X * (float)displayScale;
                        float hotspotHighLightPointY = highlightPoint.Y * (float)displayScale;
                        using (Pen hotSpotHighLightCursorPen = new Pen(new SolidBrush(Theme.HotSpotHighLightCol), 2))
                        {
                            e.Graphics.DrawPolygon(hotSpotHighLightCursorPen, new PointF[] {
                                new PointF(hotspotHighLightPointX, hotspotHighLightPointY), new PointF(hotspotHighLightPointX-10, hotspotHighLightPointY+10),
                                new PointF(hotspotHighLightPointX, hotspotHighLightPointY), new PointF(hotspotHighLightPointX-10, hotspotHighLightPointY-10)});
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Logged and drawn on the panel rather than thrown, so a failure shows on screen
                // while the rest of that paint is lost.
                utils.Log.LogMessage("exam.client.hotspotcontrol", utils.LogLevel.ERROR, "exception in backgroundpanel_paint error={0}", ex);
                e.Graphics.DrawString(ex.ToString(), Font, Brushes.Red, new PointF(0, 0));
            }
        }
        /// <summary>
        /// Maps the cursor into unscaled picture coordinates, then in None mode manages stored
        /// points, and in the other modes toggles the areas under the click with any mouse button.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
        protected virtual void backgroundPanel_Click(object sender, MouseEventArgs e)
        {
            if(LockedNoMoreAnswers)
            {
                return;
            }

            PointF mousePos = PointToClient(MousePosition);
            // The cursor is read from MousePosition relative to this control and divided by
            // displayScale; at scale 0.5 a click at (150,60) maps to (300,120).
            mousePos = new PointF(mousePos.X / (float)displayScale, mousePos.Y / (float)displayScale);

            // check if we have to use the new draw on clicked spot, if yes - go with this
            if (_answer.hotSpotMode == HotspotDrawMode.None)
            {
                Point p = Point.Round(mousePos);
                bool pointAdded = false;
                if (e.Button == MouseButtons.Left)
                {
                    // MaxToSelect 0 means no set limit and is capped at 70 points here; otherwise
                    // at most MaxToSelect points are kept. A refused click only repaints.
                    if ((_answer.MaxToSelect == 0 && _answer.getSelectedPointCount() < 70) || _answer.getSelectedPointCount() < _answer.MaxToSelect)
                    {
                        _answer.addSelectedPoint(p);
                        pointAdded = true;
                    }
                }
                else if (e.Button == MouseButtons.Right)
                {
                    // A 20x20 box centred on the click finds stored points up to 10 units away on
                    // each axis; it is in unscaled units, so at scale 0.5 its reach on screen is 5
                    // pixels.
                    Rectangle tolerance = new Rectangle(p, new Size(20, 20));
                    tolerance.Offset(-10, -10);
                    // The loop does not stop at a hit, so with several points in reach the last
                    // one found is highlighted.
                    for (int i = 0; i < _answer.getSelectedPointCount(); i++)
                    {
                        Point point = _answer.getSelectedPoint(i);
                        if (tolerance.Contains(point))
                        {
                            highlightPoint = point;
                            ContextMenuStrip = rightClickMenu;
                            rightClickMenu.Show();
                            Point menuShowPosition = new Point(MousePosition.X, MousePosition.Y);
                            menuShowPosition.Offset(-5, -5);
                            rightClickMenu.Location = menuShowPosition;
                        }
                    }
                }
                if (!pointAdded)
                {
                    backPanel.Invalidate();
                    return;
                }
            }

            // Without new style at the end you will occur populateAnswers() - what is not a necessity.
            // To continue in this, itemsarea must be based correctly after.
            
            utils.Log.LogMessage("exam.client.hotspot", utils.LogLevel.DEBUG1, "MouseClick Location={0}", mousePos.ToString());

            // In modes other than None every button reaches here, so a right click toggles an area
            // just like a left one.
            populateAnswers(mousePos);

            backPanel.Invalidate();
        }

        /// <summary>
        /// Tests the position against every answer polygon, correct ones first, and updates the
        /// chosen set for each hit; it does not stop at the first hit, so overlapping areas can all
        /// be chosen.
        /// </summary>
        private void populateAnswers(PointF mousePos)
        {
            // first generate a search order.
            // this order to start with the correct answers so that if a crossover is valid it will mark the correct ones
            // this remove the problem with overlapping images with a common clickable part.
            List<int> searchOrder = new List<int>(_answer.AnswerCount);
            // Four answers with answer 2 correct give the order 2, 0, 1, 3, so under a MaxToSelect
            // limit a click on an overlap picks the correct area first.
            for (int i = 0; i < _answer.correctCount; i++)
            {
                searchOrder.Add(_answer.getCorrectAnswer(i));

            }
            for (int i = 0; i < _answer.AnswerCount; i++)
            {
                if (!searchOrder.Contains(i))
                {
                    searchOrder.Add(i);
                }

            }

            // now loop through this order, check if the mouse click is inside the answer
            // and if so update the user ans
            foreach (int ansNo in searchOrder)
            {
                ItemArea answer = _answer.getAnswer(ansNo);
                if (answer != null)
                {
                    utils.Log.LogMessage("exam.client.hotspot", utils.LogLevel.DEBUG1, "IA bounds={0}", answer.selectArea);
                    using (System.Drawing.Drawing2D.GraphicsPath GP = new System.Drawing.Drawing2D.GraphicsPath())
                    {
                        if (answer.selectArea != null && answer.selectArea.Length > 0)
                        {
                            GP.AddPolygon(answer.selectArea);
                            using (Region R = new Region(GP))
                            {
                                if (R.IsVisible(mousePos))
                                {
                                    // A chosen area is toggled off only outside None mode; in None
                                    // mode a second point in the same area leaves it chosen, and
                                    // removal comes from the delete menu's rebuild.
                                    if (_answer.UserAnswersContains(ansNo))
                                    {
                                        if (_answer.hotSpotMode != HotspotDrawMode.None)
                                        {
                                            _answer.removeUserAnswer(ansNo);
                                        }
                                    }
                                    else
                                    {
                                        // 0 again means no limit; a full set ignores further areas
                                        // without notice.
                                        if (_answer.MaxToSelect == 0
                                            || _answer.UserCount < _answer.MaxToSelect)
                                        {
                                            _answer.addUserAnswer(ansNo);
                                        }
                                    }

                                }
                            }
                        }
                    }
                }
            }
        }

        private void rightClickMenu_MouseLeave(object sender, EventArgs e)
        {
            ContextMenuStrip = null;
            rightClickMenu.Hide();
            highlightPoint = Point.Empty;
            backPanel.Invalidate();
        }

        /// <summary>
        /// Removes the highlighted point and rebuilds the chosen areas from scratch by replaying
        /// every remaining point, since several points may share one area and only a full replay
        /// tells whether it is still hit.
        /// </summary>
        void deleteItem_Click(object sender, EventArgs e)
        {
            if (!highlightPoint.IsEmpty)
            {
                _answer.removeSelectedPoint(highlightPoint);
                _answer.ClearUserAnswers();

                for (int i = 0; i < _answer.getSelectedPointCount(); i++)
                {
                    populateAnswers(_answer.getSelectedPoint(i));
                }

                rightClickMenu_MouseLeave(new object(), EventArgs.Empty);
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

        /// <summary>
        /// Creates the docked backPanel and wires its MouseClick; AutoScaleMode None keeps the
        /// pixel sizes set in DisplayControl from being rescaled for font or DPI.
        /// </summary>
        private void InitializeComponent()
        {
            this.backPanel = new examlib.UserControls.HotSpotUI.MyPanel();
            this.SuspendLayout();

            // 
            // backPanel
            // 
            this.backPanel.Dock = DockStyle.Fill;
            this.backPanel.MouseClick += new System.Windows.Forms.MouseEventHandler(this.backgroundPanel_Click);
            // 
            // HotSpotCtrl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.Controls.Add(this.backPanel);
            this.Name = "HotSpotCtrl";
            this.Size = new System.Drawing.Size(481, 411);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
