/*
 * Shows a matching question: each item is a bordered picture box at its stored location. The
 * candidate links two items by dragging from one and releasing over another, which records the
 * pair in the answer model and draws an arrow between facing edges. Arrows only mirror the model
 * and are rebuilt from its stored pairs on each display and resize. During a drag tmpLine follows
 * the cursor, and a right click on an arrow marks it in delLine for a Delete menu. These lines are
 * painted on the control's own surface, and the clear button wipes every pair.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.Threading;
using DevComponents.DotNetBar;
using utils;

using examdata;
using examdata.client.examProperties.answers;
using ClientExam;
using ClientExam.QuestionWizard;
using examlib.UserControls;

namespace examlib.UserControls.MatchUI
{
    public class MatchControl : CustomUserControl
    {
        /// <summary>
        /// Lines currently drawn; addLine refuses a line that repeats a stored one in either
        /// direction.
        /// </summary>
        protected class ArrowList
        {
            List<MyLine> lines = new List<MyLine>();
			public List<MyLine> getLines()
			{
				return lines;
			}

			public void Remove(MyLine delLine)
			{
				lines.Remove(delLine);
			}
			public void Clear()
			{
				lines.Clear();
			}

            /// <summary>
            /// A new line is a duplicate if a stored line has the same start and end, or is that
            /// line reversed; coordinates decide, not item IDs. Example: with (10,20)-(50,20)
            /// stored, (50,20)-(10,20) is refused but (10,20)-(50,60) is added.
            /// </summary>
            public void addLine(MyLine newLine)
            {
                foreach (MyLine line in lines)
                {
                    if (line.x1 == newLine.x1 &&
                        line.y1 == newLine.y1
                        )
                    {
						if (!(line.x2 == newLine.x2 &&
						     line.y2 == newLine.y2)
							)
						{
							continue;
						}
						return;
                    }
                    if (line.x2 == newLine.x1 &&
                        line.y2 == newLine.y1 &&
						line.x1 == newLine.x2 &&
						line.y1 == newLine.y2
                        )
                    {
						return;
                    }
				}
				lines.Add(newLine);
				Log.LogMessage("exam.client.match", LogLevel.DEBUG, "PAINT - DRAW ADDED - x1={0} y1={1} x2={2} y2={3}",
				              newLine.x1,
				              newLine.y1,
				              newLine.x2,
				              newLine.y2
				             );
			}
		}

		/// <summary>
		/// Line in control client coordinates plus the Tag indexes of the two linked boxes; leftID
		/// is the drag source and rightID the drop target, whichever way the line points.
		/// </summary>
		protected class MyLine
		{
			public int leftID, rightID;
			public int x1, y1, x2, y2;

			public MyLine()
			{
			}

			public MyLine(int i_x1, int i_y1, int i_x2, int i_y2)
			{
				this.x1 = i_x1;
				this.y1 = i_y1;
				this.x2 = i_x2;
				this.y2 = i_y2;
			}

            public MyLine(int i_x1, int i_y1, int i_x2, int i_y2, int i_leftID, int i_rightID) : this(i_x1, i_y1, i_x2, i_y2)
			{
				this.leftID = i_leftID;
				this.rightID = i_rightID;
            }

            public string ToString()
            {
                return string.Format("({0},{1}),({2},{3})", x1, y1, x2, y2);    
            }
        }

  		// the coords when used for drawing on the control
		protected virtual ArrowList Arrows
		{
			get { return this._arrows; }
			set { this._arrows = value; }
		}
		/// <summary>
		/// Backing list for Arrows; ControlShutDown sets Arrows to null, after which
		/// redefineAllLinks returns early and painting skips the stored lines.
		/// </summary>
		private ArrowList _arrows = new ArrowList();
		protected examdata.client.examProperties.answers.Match _answer;
		/// <summary>
		/// Picture boxes in item order, so a box's index here equals its Tag and the indexes stored
		/// in match pairs.
		/// </summary>
		protected List<PictureBox> answerRenderings = new List<PictureBox>();
		private const int initYPos = 5;
		/// <summary>
		/// Line following the cursor during a drag; null when no drag is under way, which keeps it
		/// from being painted.
		/// </summary>
		private MyLine tmpLine;

        /// <summary>
        /// Pen width for every arrow, and also the width of the hit area that right clicks test
        /// against.
        /// </summary>
        int lineThickness = 4;
        ContextMenuStrip rightClickMenu;
        ToolStripMenuItem deleteItem;
        /// <summary>
        /// Arrow picked by a right click; painted in the highlight colour and removed by the Delete
        /// item.
        /// </summary>
        private MyLine delLine;
        const int middleGap = 400;
        private System.ComponentModel.IContainer components = null;

        internal override string HowToStr()
        {
            return ClientShell.getLanguagePhrase("Drag one item to another to Create a Match");
        }

        internal override void OnScroll(object sender, ScrollEventArgs e)
        {
        }

        /// <summary>
        /// The clear button is added here and again in DisplayControl after Controls is emptied,
        /// where its size is reset. Painting is on the control itself, so child boxes cover any
        /// part of a line that crosses them.
        /// </summary>
        public MatchControl() : base()
        {
            InitializeComponent();
            
            btnClear.Text = ClientExam.ClientShell.getLanguagePhrase("Clear Matches");
            btnClear.Click += new EventHandler(btnClear_Click);
            btnClear.Size = new Size(Size.Width, 35);
            Controls.Add(btnClear);
            this.Paint += new PaintEventHandler(backgroundPanel_Paint);
        }

		/// <summary>
		/// A null question, or one whose answer detail is not a Match, is ignored and leaves the
		/// previous question shown.
		/// </summary>
		protected override void setQuestionToDisplay(examdata.client.examProperties.Question value)
		{
			if (value == null)
				return;
			if (!(value.answerDetail is examdata.client.examProperties.answers.Match))
				return;

			_question = value;
			_answer = (examdata.client.examProperties.answers.Match)_question.answerDetail;

			UpdateLayout();
			Display();
		}

		protected override void UpdateLayoutControl()
		{
			examdata.client.examProperties.Question _question = this.QuestionToDisplay;
			return;
		}

		protected PictureBox createButton()
		{
			PictureBox btn = new PictureBox();

			btn.BorderStyle = BorderStyle.FixedSingle;

			return btn;
		}

		protected ButtonX btnClear = new ButtonX();
		/// <summary>
		/// Rebuilds every child from the answer model, then rebuilds the arrows from the stored
		/// pairs and sets up the delete menu.
		/// </summary>
		protected override void DisplayControl()
		{
			// Controls.Clear only detaches the old boxes, so their mouse handlers are removed
			// first to keep them out of the drag code.
			foreach (Control c in Controls)
			{
				if (c is PictureBox)
				{
					RemoveHandlers((PictureBox)c);
				}
			}
			Controls.Clear();

			Controls.Add(btnClear);
            btnClear.Enabled = true;


            this.Font = examlib.Usercontrols.DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
            this.SuspendLayout();
            this.BackColor = _answer.BackColor;
			answerRenderings.Clear();
            for( int c = 0; c < _answer.Answers.Count; ++c)
            {
                ItemLocation curitem = _answer.Answers[c];
                PictureBox picbox = createButton();
                picbox.Location = curitem.Location;
                picbox.Size = curitem.Size;
                // Each box gets a bitmap of its own size; text is drawn in dark blue and wrapped
                // to the box, and items without text get a blank bitmap.
                if (!string.IsNullOrEmpty(curitem.Text))
                {
                    Image bmp = new Bitmap(picbox.Width, picbox.Height);
                    using (Graphics g = Graphics.FromImage(bmp))
                    {
                        g.DrawString(curitem.Text, Font, Brushes.DarkBlue, new Rectangle(0, 0, picbox.Width, picbox.Height));
                    }
                    picbox.Image = bmp;
                }
                else
                {
                    Image bmp = new Bitmap(picbox.Width, picbox.Height);
                    picbox.Image = bmp;
                }
                // uint.MaxValue means no picture; otherwise the id, box, store, text and font go
                // to DrawingUtils.SetPicBoxImageThreaded on a thread-pool thread, so the picture
                // arrives after this method returns.
                if (curitem.ImageID != uint.MaxValue)
                {
                    object[] attributes = new object[] { curitem.ImageID, picbox, curitem.MassStore,curitem.Text,Font};
                    ThreadPool.QueueUserWorkItem(new WaitCallback(examlib.Usercontrols.DrawingUtils.SetPicBoxImageThreaded), attributes);
                }
                picbox.Tag = c;
                picbox.Visible = true;
                AddHandlers(picbox);
                answerRenderings.Add(picbox);
                Controls.Add(picbox);
            }

            // The clear button runs along the bottom of the minimum size, 8 pixels in from each
            // side and 32 high: MinSize 500x400 puts it from x 8 to 492 at y 368.
            btnClear.Location = new Point(8, _answer.MinSize.Height - 32);
			btnClear.Size = new Size(_answer.MinSize.Width - 16, 32);

			MinimumSize = _answer.MinSize;

            Size = MinimumSize;
			// Runs after the boxes are placed because line ends are computed from box locations.
			redefineAllLinks();
            // The menu, its handlers and the control's MouseUp handler are all attached anew on
            // every display call.
            rightClickMenu = new ContextMenuStrip();
            deleteItem = new ToolStripMenuItem();

            rightClickMenu.Items.AddRange(new ToolStripItem[] { deleteItem });
            rightClickMenu.Size = new Size(153, 48);
            // deleteItem
            deleteItem.Size = new Size(152, 22);
            deleteItem.Text = ClientShell.getLanguagePhrase("Delete");
			deleteItem.Click += new EventHandler(deleteSelectedLink);
            rightClickMenu.MouseLeave += new EventHandler(rightClickMenu_MouseLeave);
            this.MouseUp += new MouseEventHandler(backgroundPanel_MouseUp);
			this.ResumeLayout();
			OnLayoutAnswerControl(new object(), new EventArgs());
        }

        /// <summary>
        /// On a right click, marks the first arrow whose widened outline contains the cursor and
        /// opens the Delete menu 10 pixels up and left of it. With lineThickness 4 the cursor must
        /// be within about 2 pixels of the line's centre.
        /// </summary>
        protected virtual void backgroundPanel_MouseUp(object sender, MouseEventArgs e)
        {
            if (LockedNoMoreAnswers)
            {
                return;
            }
            if (e.Button == MouseButtons.Right)
            {
                Point pt = this.PointToClient(new Point(MousePosition.X, MousePosition.Y));
                foreach (MyLine l in Arrows.getLines())
                {
                    GraphicsPath path1 = new GraphicsPath();
                    path1.AddLine(l.x1, l.y1, l.x2, l.y2);
                    path1.Widen(new Pen(Color.Blue, lineThickness));
                    Region region1 = new Region(path1);
                    if (region1.IsVisible(pt))
                    {
                        delLine = l;

                        this.ContextMenuStrip = rightClickMenu;
                        rightClickMenu.Show();
                        Point popupPoint = new Point(MousePosition.X, MousePosition.Y);
                        popupPoint.Offset(-10, -10);
                        rightClickMenu.Location = popupPoint;
                        this.Invalidate();
                        return;
                    }
                }
            }
        }

        void rightClickMenu_MouseLeave(object sender, EventArgs e)
        {
            this.ContextMenuStrip = null;
            rightClickMenu.Hide();
            delLine = null;
            this.Invalidate();
        }

        /// <summary>
        /// Removes the drawn line and its stored pair, then closes the menu the same way leaving it
        /// does.
        /// </summary>
        void deleteSelectedLink(object sender, EventArgs e)
        {
            if (delLine != null)
            {
                Arrows.Remove(delLine);
                removeAnswer(delLine);
                rightClickMenu_MouseLeave(new object(), EventArgs.Empty);
            }
        }
        protected virtual void removeAnswer(MyLine delLine)
        {
            _answer.removeUserAnswer(delLine.leftID, delLine.rightID);
        }
		/// <summary>
		/// redefine all screen links based on the latest screen setup
		/// </summary>
        protected virtual void redefineAllLinks()
        {
			if (Arrows == null)
				return;
			Arrows.Clear();

			if (_answer != null && answerRenderings != null &&
                answerRenderings.Count > 0)
            {
				// Stored pairs are replayed with redefine set, so they are not offered to the
				// model again; From and To index answerRenderings directly, so each must be below
				// its count.
				foreach (Match.MatchPair answTo in this._answer.UserAnswers)
                {
                    addLink((PictureBox)answerRenderings[answTo.From], (PictureBox)answerRenderings[answTo.To], true);
                }
            }
        }

		/// <summary>
		/// Wired in InitializeComponent; rebuilds the lines from the stored pairs on every resize.
		/// </summary>
		private void MatchControl_Resize(object sender, System.EventArgs e)
		{
            redefineAllLinks();
        }

		private void btnClear_Click(object sender, EventArgs e)
		{
            if (LockedNoMoreAnswers)
            {
                return;
            }
			clearLinks();
		}

		protected virtual void clearLinks()
		{
			_answer.clearUserAnswers();
			Arrows.Clear();
			this.Invalidate();
		}


		/// <summary>
		/// Set by a left-button move over a box and cleared on every unlocked mouse up; only a
		/// release after such a move can create a link, so a plain click links nothing.
		/// </summary>
		private bool MoveDragging;

		protected virtual void AddHandlers(PictureBox pic)
		{
			pic.MouseDown += new MouseEventHandler(GeneralMouseDown);
			pic.MouseUp += new MouseEventHandler(GeneralMouseUp);
			pic.MouseMove += new MouseEventHandler(GeneralMouseMove);
		}

		/// <summary>
		/// Removal works with new delegate objects because delegates to the same method and target
		/// compare equal.
		/// </summary>
		void RemoveHandlers(PictureBox pic)
		{
			pic.MouseDown -= new MouseEventHandler(GeneralMouseDown);
			pic.MouseUp -= new MouseEventHandler(GeneralMouseUp);
            pic.MouseMove -= new MouseEventHandler(GeneralMouseMove);			
		}

		/// <summary>
		/// Starts a drag with a line whose ends are all 0 until the first move fills them.
		/// </summary>
		protected virtual void GeneralMouseDown(object obj, MouseEventArgs e)
		{
			PictureBox sender = obj as PictureBox;
			if (sender == null)
				return;
            tmpLine = new MyLine();
		}

		/// <summary>
		/// The box that got the mouse down keeps the mouse capture, so sender stays the drag source
		/// while the cursor crosses other boxes; the line is recomputed on each move.
		/// </summary>
		protected virtual void GeneralMouseMove(object sender, MouseEventArgs e)
		{
			Log.LogMessage("exam.client.match", LogLevel.DEBUG, "move drag={0}", e.Button == MouseButtons.Left);
			if (e.Button != MouseButtons.Left)
				return;
			MoveDragging = true;

			PictureBox pic = sender as PictureBox;
			if (pic == null)
				return;

			if (tmpLine == null)
			{
				tmpLine = new MyLine();
			}
			Log.LogMessage("exam.client.match", LogLevel.DEBUG, "move - left={0} topGap={1}", MousePosition.X, MousePosition.Y);
			Point pt = this.PointToClient(new Point(MousePosition.X, MousePosition.Y));
			tmpLine.x2 = pt.X;
			tmpLine.y2 = pt.Y;
            // The start point sits on the box edge facing the cursor, or at the box centre along
            // an axis where the cursor lies within the box. Example: box at (100,50), 80x40,
            // cursor at (300,70): y1 is the centre 70 and x1 the right edge 180.
            if (pt.Y < pic.Location.Y)
                tmpLine.y1 = pic.Location.Y;
            else if (pt.Y > pic.Location.Y + pic.Height)
                tmpLine.y1 = pic.Location.Y + pic.Height;
            else
                tmpLine.y1 = pic.Location.Y + (pic.Height / 2);

            if (pt.X < pic.Location.X)
                tmpLine.x1 = pic.Location.X;
            else if (pt.X > pic.Location.X + pic.Width)
                tmpLine.x1 = pic.Location.X + pic.Width;
            else
                tmpLine.x1 = pic.Location.X + (pic.Width / 2);
			Log.LogMessage("exam.client.match", LogLevel.DEBUG, "added{0} {1} {2} {3}",
			              tmpLine.x1,
			              tmpLine.y1,
			              tmpLine.x2,
			              tmpLine.y2
			             );

			this.Invalidate();
		}

		/// <summary>
		/// Links the drag source to the first other box touched by a 2x2 rectangle around the
		/// cursor, then ends the drag; when answers are locked it returns before MoveDragging and
		/// tmpLine are cleared.
		/// </summary>
		protected virtual void GeneralMouseUp(object obj, MouseEventArgs e)
		{
            if (LockedNoMoreAnswers)
            {
                return;
            }
			Rectangle pt = new Rectangle(this.PointToClient(new Point(MousePosition.X - 1, MousePosition.Y - 1)), new Size(2, 2));
			Log.LogMessage("exam.client.match", LogLevel.DEBUG, "sender={0}", pt);
			Log.LogMessage("exam.client.match", LogLevel.DEBUG, "up drag={0}", MoveDragging);


			if (MoveDragging)
			{
				PictureBox sender = obj as PictureBox;
				if (sender != null)
				{
					foreach (PictureBox label in answerRenderings)
					{
						if (label.Equals(sender))
							continue;
						Log.LogMessage("exam.client.match", LogLevel.DEBUG, "label={0}", label.Bounds);
						if (!label.Bounds.IntersectsWith(pt))
							continue;

						Log.LogMessage("exam.client.match", LogLevel.DEBUG, "intersects");
						addLink(sender, label, false);
						break;
					}
				}
			}
			MoveDragging = false;
			tmpLine = null;
			this.Invalidate();
		}

		/// <summary>
		/// Chooses arrow ends on facing edges, side by side by X first, then stacked by Y. The line
		/// runs left to right or top to bottom, so the arrowhead lands on the right or lower box,
		/// which may be the drag source. Example: from at (10,50), 100x40, and to at (300,60),
		/// 100x40, give (110,70)-(300,80).
		/// </summary>
		protected virtual void addLink(PictureBox from, PictureBox to, bool redefine)
		{
			int x1 = 0, y1 = 0;
			int x2 = 0, y2 = 0;
            if (from.Location.X + from.Width < to.Location.X)
            {
                // right to left
                x1 = from.Location.X + from.Width;
                y1 = from.Location.Y + from.Height / 2;
                x2 = to.Location.X;
                y2 = to.Location.Y + to.Height / 2;
            }
            else if (from.Location.X > to.Location.X + to.Width)
            {
                // left to right
                x1 = to.Location.X + to.Width;
                y1 = to.Location.Y + to.Height / 2;
                x2 = from.Location.X;
                y2 = from.Location.Y + from.Height / 2;
            }
            else if ((from.Location.Y + from.Height < to.Location.Y))
            {
                // from is top
                x1 = from.Location.X + from.Width / 2;
                y1 = from.Location.Y + from.Height;
                x2 = to.Location.X + to.Width / 2;
                y2 = to.Location.Y;
            }
            else if (from.Location.Y > to.Location.Y + to.Height)
            {
                // to is top
                x1 = to.Location.X + to.Width / 2;
                y1 = to.Location.Y + to.Height;
                x2 = from.Location.X + from.Width / 2;
                y2 = from.Location.Y;
            }
            
			// Boxes overlapping on both axes match no case and keep all zeros, which the check
			// logs as an error; the same log fires when any end lies on x or y 0. With redefine
			// false the line is drawn only when addUserAnswer returns true.
			if (redefine || _answer.addUserAnswer((int)from.Tag, (int)to.Tag))
			{
				if (x1 == 0 || x2 == 0 || y1 == 0 || y2 == 0)
				{
					Log.LogMessage("exam.client.match", LogLevel.ERROR, "error new line was not set correctly");
				}
				Arrows.addLine(new MyLine(x1, y1, x2, y2, (int)from.Tag, (int)to.Tag));
                Log.LogMessage("exam.client.match", LogLevel.DEBUG, "link 1={0},{1} - {2},{3}", x1, y1, x2, y2);
                this.Invalidate();
            }
		}

        /// <summary>
        /// Draws the stored arrows, then the drag line, then delLine in the highlight colour on
        /// top, each 4 pixels wide with an arrowhead at the x2,y2 end; an exception is logged and
        /// ends that paint.
        /// </summary>
        protected virtual void backgroundPanel_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
            try
            {
                Graphics g = e.Graphics;
                if (Arrows != null)
                {
                    Log.LogMessage("exam.client.match", LogLevel.DEBUG, "PAINT - inside arrows");
					foreach (MyLine line in Arrows.getLines())
					{
						Log.LogMessage("exam.client.match", LogLevel.DEBUG, "PAINT - DRAW - x1={0} y1={1} x2={2} y2={3}",
						              line.x1,
						              line.y1,
						              line.x2,
						              line.y2
						             );
                        using (Pen arrowPen = new Pen(examdata.Theme.MatchLineCol, lineThickness))
                        {
                            arrowPen.StartCap = LineCap.NoAnchor;
                            arrowPen.EndCap = LineCap.ArrowAnchor;
                            g.DrawLine(arrowPen, line.x1, line.y1, line.x2, line.y2);
                        }
					}
				}
                if (tmpLine != null)
                {
                    using (Pen arrowPen = new Pen(examdata.Theme.MatchLineCol, lineThickness))
                    {
                        arrowPen.StartCap = LineCap.NoAnchor;
                        arrowPen.EndCap = LineCap.ArrowAnchor;
                        g.DrawLine(arrowPen, tmpLine.x1, tmpLine.y1, tmpLine.x2, tmpLine.y2);
                    }
                    Log.LogMessage("exam.client.match", LogLevel.DEBUG, "PAINT - tmpQuest line drawn");
                }

                if (delLine != null)
                {
                    using (Pen arrowPen = new Pen(examdata.Theme.MatchHighlightCol, lineThickness))
                    {
                        arrowPen.StartCap = LineCap.NoAnchor;
                        arrowPen.EndCap = LineCap.ArrowAnchor;
                        g.DrawLine(arrowPen, delLine.x1, delLine.y1, delLine.x2, delLine.y2);
                    }
                    Log.LogMessage("exam.client.match", LogLevel.DEBUG, "PAINT - delLine line drawn");
                }
            }
            catch (Exception exe)
            {
                Log.LogMessage("exam.client.match", LogLevel.ERROR, "PAINT - ERROR{0}", exe.ToString());
            }
        }

        /// <summary>
        /// After this Arrows is null, so redefineAllLinks and painting skip the lines.
        /// </summary>
        protected override void ControlShutDown()
        {
            answerRenderings.Clear();
            tmpLine = null;
            Arrows = null;
        }

        internal override void lockDisplayforMarking(bool lockDisplay)
        {
            this.Enabled = !lockDisplay;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Wires Resize to rebuild the arrows; AutoScaleMode None keeps the stored item positions
        /// and sizes in plain pixels.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.Name = "MatchControl";
            this.Resize += new System.EventHandler(this.MatchControl_Resize);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
   }
}
