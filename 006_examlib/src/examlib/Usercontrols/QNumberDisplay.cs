/*
 * Shows a horizontal strip of numbered question cells that the user clicks to pick a question,
 * drawing cells before the selection as done, the selection as current and the rest as not yet
 * reached. The numbers are painted on a wide inner panel that sits inside a fixed container panel,
 * which clips it. When the cells don't all fit, arrow images are drawn in the control's own
 * margins either side of the container, and holding the mouse there scrolls the strip on a
 * repeating timer. The NumberOfQuestions setter and OnResize decide whether arrows are needed,
 * then PositionPanel2BasedOnSelectedQuestion centres the selected cell and clamps the strip.
 * SetArrows swaps among arrow images built once in the constructor, repainting only when the
 * chosen image changes.
 */
#region Using directives

using examdata;
using examlib.Usercontrols;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Timers;
using System.Windows.Forms;

#endregion Using directives

namespace examlib.UserControls
{
    /// <summary>
    /// This control is used to show question numbers that the user can press to navigate between questions
    /// Theme.NavigationBrush defines the brush used to draw a current question
    /// </summary>
    public class QNumberDisplay : UserControl
    {

        /// <summary>
        /// Every number cell is 48 wide and 32 high, drawn 8 pixels below the top of the strip; all
        /// index-to-pixel conversions divide or multiply by this width.
        /// </summary>
        private readonly Size numSize = new Size(48, 32);
        /// <summary>
        /// X position of the strip inside the container: 0 when the strip is wider than the
        /// container, otherwise the value that centres the cells.
        /// </summary>
        private int iLeftOffset = 0;

        /// <summary>
        /// True only while the cells are wider than the container; it gates arrow painting and
        /// mouse-driven scrolling.
        /// </summary>
        private bool drawArrows = true;

        // Double Buffered Controls
        private DoubleBufferedPanel pnlDisplayCont;
        private DoubleBufferedPanel pnlNumbers;

        /// <summary>
        /// Repeats the scroll step while an arrow margin is held; its Elapsed handler runs off the
        /// UI thread.
        /// </summary>
        private System.Timers.Timer panelMoveTimer = new System.Timers.Timer();

        private Bitmap bmpDone;
        private Bitmap bmpCurrent;
        private Bitmap bmpNotYet;
        private Bitmap bmpLeftArrowDefault;
        private Bitmap bmpRightArrowDefault;
        private Bitmap bmpLeftArrowDisabled;
        private Bitmap bmpRightArrowDisabled;
        private Bitmap bmpLeftArrowHighlighted;
        private Bitmap bmpRightArrowHighlighted;
        private Bitmap bmpLeftArrowDown;
        private Bitmap bmpRightArrowDown;
        /// <summary>
        /// The left and right images currently painted, each pointing at one of the prebuilt
        /// variants; SetArrows compares these references to avoid needless repaints.
        /// </summary>
        private Bitmap bmpLeftArrow;
        private Bitmap bmpRightArrow;

        private Font fnt = new Font(FontFamily.GenericSansSerif, 16);

        /// <summary>
        /// Scroll direction flags plus a flag that the tick clears once the strip reaches an end or
        /// the mouse is released.
        /// </summary>
        private bool movingLeft;
        private bool movingRight;
        private bool moving;

        private int _NumberOfQuestions;
        /// <summary>
        /// Index of the current question, with -1 meaning none has been set yet.
        /// </summary>
        private int _iSelectedQuestion = -1;
        private bool _bAllowNumberSelection = true;

        public event EventHandler SelectionChanged;

        #region Constructors

        /// <summary>
        /// InitializeComponent must run first because it creates both panels, and CreateBitmaps
        /// reads the container's left margin and the control's height from that layout to size the
        /// arrow images.
        /// </summary>
        public QNumberDisplay()
        {
            InitializeComponent();

            pnlNumbers.BackColor = Theme.ArrowBackColor;
            pnlDisplayCont.BackColor = Theme.ArrowBackColor;


            pnlNumbers.Paint += new PaintEventHandler(this.pnlNumbers_Paint);
            pnlNumbers.MouseUp += new MouseEventHandler(this.pnlNumbers_Up);
            pnlNumbers.Location = new System.Drawing.Point(0, 0);
            pnlNumbers.Size = pnlDisplayCont.Size;

            CreateBitmaps();

            // The strip starts at Left 0, so there is nothing to scroll back to and the left arrow
            // starts disabled.
            bmpLeftArrow = this.bmpLeftArrowDisabled;
            bmpRightArrow = this.bmpRightArrowDefault;

            this.Invalidate();
            pnlNumbers.Invalidate();

            // QNumberDisplay
            this.MouseMove += new MouseEventHandler(this.QNumberDisplay_MouseMove);
            this.MouseLeave += new EventHandler(this.QNumberDisplay_MouseLeave);
            this.MouseDown += new MouseEventHandler(this.QNumberDisplay_MouseDown);
            this.MouseUp += new MouseEventHandler(this.QNumberDisplay_MouseUp);

            // Every 300 ms while the mouse is held, the strip moves another five cells.
            panelMoveTimer.Interval = 300;
            panelMoveTimer.Elapsed += new ElapsedEventHandler(panelMoveTimer_Tick);
            panelMoveTimer.AutoReset = true;

        }

        #endregion Constructors

        #region UI Functions

        private void panelMoveTimer_Tick(object sender, ElapsedEventArgs e)
        {
            ThreadedpanelMove();
        }

        private delegate void delPanelMove();
        private void ThreadedpanelMove()
        {
            if (pnlNumbers.InvokeRequired)
            {
                // BeginInvoke queues this same method on the UI thread and returns at once, so the
                // timer thread never touches the panels itself.
                this.BeginInvoke(new delPanelMove(ThreadedpanelMove));
                return;
            }

            // One step is five cells, 240 pixels. Example: a 1200 wide container and 30 questions
            // give a 1440 wide strip; moving right takes Left to -240, then -480, whose Right of
            // 960 falls short, so Left is clamped to -240 and moving stops.
            int iWidthMove = numSize.Width * 5;

            if (this.movingLeft)
            {
                pnlNumbers.Left += iWidthMove;
                if (pnlNumbers.Left > 0)
                {
                    pnlNumbers.Left = 0;
                    this.moving = false;
                }
            }

            if (this.movingRight)
            {
                pnlNumbers.Left -= iWidthMove;
                if (pnlNumbers.Right < pnlDisplayCont.Width)
                {
                    pnlNumbers.Left = pnlDisplayCont.Width - pnlNumbers.Width;
                    this.moving = false;
                }
            }

            pnlNumbers.Invalidate();

            // Once an end is reached the timer stops and both direction flags reset, so the next
            // press starts clean.
            if (!moving)
            {
                panelMoveTimer.Stop();
                this.movingRight = false;
                this.movingLeft = false;
            }
        }

        private void QNumberDisplay_MouseUp(object sender, MouseEventArgs e)
        {
            this.moving = false;
            panelMoveTimer.Stop();
            this.SetArrows(e.Location, false, false);
        }

        /// <summary>
        /// Mouse events on the control itself arrive only over the margins not covered by the
        /// container, so a press here is a press on one of the arrows.
        /// </summary>
        private void QNumberDisplay_MouseDown(object sender, MouseEventArgs e)
        {
            if (drawArrows)
            {
                System.Drawing.Point p = this.PointToClient(MousePosition);

                // The half of the control that was pressed picks the direction; the first step
                // happens at once and the timer repeats it.
                if (p.X < this.Width / 2)
                {
                    this.movingLeft = true;
                    this.movingRight = false;
                }
                else if (p.X > this.Width / 2)
                {
                    this.movingRight = true;
                    this.movingLeft = false;
                }

                this.moving = true;
                ThreadedpanelMove();
                panelMoveTimer.Start();
            }

            // A left-button press shows the pressed arrow image for the side under the mouse.
            this.SetArrows(e.Location, false, (e.Button == MouseButtons.Left));
        }

        private void QNumberDisplay_MouseLeave(object sender, System.EventArgs e)
        {
            this.moving = false;
            panelMoveTimer.Stop();
            // With the mouse gone, position is ignored and each arrow falls back to its default or
            // disabled image.
            this.SetArrows(Point.Empty, true, false);
        }

        private void QNumberDisplay_MouseMove(object sender, MouseEventArgs e)
        {
            this.SetArrows(e.Location, false, (e.Button == MouseButtons.Left));
        }

        /// <summary>
        /// Each arrow has four looks: disabled when the strip can't move that way, pressed or
        /// highlighted when the mouse is over its margin, default otherwise. The left arrow is
        /// enabled whenever Left isn't 0; the right one while the strip's Right extends more than 2
        /// pixels beyond the container width. Passing bIgnoreMousePosition skips the hover and
        /// pressed looks.
        /// </summary>
        private void SetArrows(System.Drawing.Point ptMouse, bool bIgnoreMousePosition, bool bMouseDown)
        {
            // The left margin is the area with X below the container's left edge, 40 pixels in the
            // designer layout.
            if (ptMouse.X < pnlDisplayCont.Left && !bIgnoreMousePosition)
            {
                if (pnlNumbers.Left != 0)
                {
                    if (bMouseDown)
                    {
                        if ((bmpLeftArrow != this.bmpLeftArrowDown))
                        {
                            bmpLeftArrow = this.bmpLeftArrowDown;
                            this.Invalidate();
                        }
                    }
                    else
                    {
                        if ((bmpLeftArrow != this.bmpLeftArrowHighlighted))
                        {
                            bmpLeftArrow = this.bmpLeftArrowHighlighted;
                            this.Invalidate();
                        }
                    }
                }
                else
                {
                    if (bmpLeftArrow != this.bmpLeftArrowDisabled)
                    {
                        bmpLeftArrow = this.bmpLeftArrowDisabled;
                        this.Invalidate();
                    }
                }
            }
            else
            {
                if (pnlNumbers.Left != 0)
                {
                    if (bmpLeftArrow != this.bmpLeftArrowDefault)
                    {
                        bmpLeftArrow = this.bmpLeftArrowDefault;
                        this.Invalidate();
                    }
                }
                else
                {
                    if (bmpLeftArrow != this.bmpLeftArrowDisabled)
                    {
                        bmpLeftArrow = this.bmpLeftArrowDisabled;
                        this.Invalidate();
                    }
                }
            }

            // The right margin is the area past the container's right edge, where OnPaint draws
            // the right arrow.
            if (ptMouse.X > pnlDisplayCont.Right && !bIgnoreMousePosition)
            {
                if (pnlNumbers.Right > pnlDisplayCont.Width + 2)
                {
                    if (bMouseDown)
                    {
                        if ((bmpRightArrow != this.bmpRightArrowDown))
                        {
                            bmpRightArrow = this.bmpRightArrowDown;
                            this.Invalidate();
                        }
                    }
                    else
                    {
                        if ((bmpRightArrow != this.bmpRightArrowHighlighted))
                        {
                            bmpRightArrow = this.bmpRightArrowHighlighted;
                            this.Invalidate();
                        }
                    }
                }
                else
                {
                    if (bmpRightArrow != this.bmpRightArrowDisabled)
                    {
                        bmpRightArrow = this.bmpRightArrowDisabled;
                        this.Invalidate();
                    }
                }
            }
            else
            {
                if (pnlNumbers.Right > pnlDisplayCont.Width + 2)
                {
                    if (bmpRightArrow != this.bmpRightArrowDefault)
                    {
                        bmpRightArrow = this.bmpRightArrowDefault;
                        this.Invalidate();
                    }
                }
                else
                {
                    if (bmpRightArrow != this.bmpRightArrowDisabled)
                    {
                        bmpRightArrow = this.bmpRightArrowDisabled;
                        this.Invalidate();
                    }
                }
            }
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);

            // Keeps equal margins on both sides for the arrows: a 1280 wide control with the
            // container at X 40 gives a 1200 wide container.
            pnlDisplayCont.Width = this.Width - (pnlDisplayCont.Location.X * 2);

            // With 30 questions, 30 × 48 = 1440 exceeds 1200, so arrows are needed; with 10
            // questions, 480 fits and the offset becomes 600 - 240 = 360, centring the cells.
            if (NumberOfQuestions * numSize.Width > pnlDisplayCont.Width)
            {
                drawArrows = true;
                pnlNumbers.Width = NumberOfQuestions * numSize.Width;
                iLeftOffset = 0;
            }
            else
            {
                drawArrows = false;
                pnlNumbers.Width = pnlDisplayCont.Width;
                iLeftOffset = (pnlDisplayCont.Size.Width / 2) - (_NumberOfQuestions * numSize.Width / 2);
            }

            // Whichever branch ran, the strip ends up exactly as wide as all its cells.
            pnlNumbers.Width = NumberOfQuestions * numSize.Width;

            // Re-centres the current question for the new width; this also stores the index again.
            PositionPanel2BasedOnSelectedQuestion(this._iSelectedQuestion);

            this.Invalidate();
        }

        /// <summary>
        /// Converts the click into a cell index from the mouse position relative to the container
        /// minus the strip offset. Example: X 500 with the strip at Left -240 gives 740 / 48 = 15,
        /// the cell labelled 16. SelectionChanged is raised on every accepted click, whether or not
        /// the index changed.
        /// </summary>
        private void pnlNumbers_Up(object sender, EventArgs e)
        {
            if (_bAllowNumberSelection)
            {
                System.Drawing.Point p = pnlDisplayCont.PointToClient(MousePosition);
                int ix = (p.X - pnlNumbers.Location.X) / numSize.Width;
                this.PositionPanel2BasedOnSelectedQuestion(ix);

                if (SelectionChanged != null)
                {
                    SelectionChanged(this, new System.EventArgs());
                }
            }
        }

        /// <summary>
        /// Stores the index, then sets the strip's Left so the chosen cell's left edge sits at the
        /// container's centre, clamped so no gap shows at either end. Example: index 20 has X 960
        /// and a 1200 wide container puts Left at -360; Right is then 1080, under 1200, so Left
        /// becomes 1200 - 1440 = -240. It relies on drawArrows having already been set by its
        /// caller.
        /// </summary>
        private void PositionPanel2BasedOnSelectedQuestion(int ix)
        {
            _iSelectedQuestion = ix;

            Rectangle r = this.GetItemRectFromidx(ix);

            pnlNumbers.Width = NumberOfQuestions * numSize.Width;

            if (NumberOfQuestions * numSize.Width > pnlDisplayCont.Width)
            {
                iLeftOffset = 0;
            }
            else
            {
                iLeftOffset = (pnlDisplayCont.Size.Width / 2) - (_NumberOfQuestions * numSize.Width / 2);
            }

            if (drawArrows)
            {
                pnlNumbers.Left = iLeftOffset - r.X + (pnlDisplayCont.Size.Width / 2);

                if (pnlNumbers.Left > 0)
                {
                    pnlNumbers.Left = 0;
                }

                if (pnlNumbers.Right < pnlDisplayCont.Width)
                {
                    pnlNumbers.Left = pnlDisplayCont.Width - pnlNumbers.Width;
                }
            }
            else
            {
                pnlNumbers.Left = iLeftOffset;
            }

            pnlNumbers.Invalidate();
            this.SetArrows(Point.Empty, true, false);
        }

        /// <summary>
        /// Cell rectangle in strip coordinates; the 8 pixel top margin matches the one used in
        /// painting.
        /// </summary>
        private Rectangle GetItemRectFromidx(int idx)
        {
            return new Rectangle(idx * numSize.Width, 8, numSize.Width, numSize.Height);
        }

        /// <summary>
        /// Paint culling: a cell is treated as visible when its X plus the strip offset lies
        /// between -100 and the primary screen's width plus 100.
        /// </summary>
        private bool IsItemOnScreen(int idx)
        {
            Rectangle r = this.GetItemRectFromidx(idx);
            if ((r.Location.X + pnlNumbers.Location.X > -100))
            {
                if ((r.Location.X + pnlNumbers.Location.X < Screen.PrimaryScreen.Bounds.Width + 100))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Each visible cell gets its prebuilt background image and its one-based number centred in
        /// it. Example: index 2 has its cell at X 96, so the text is placed with its centre at X
        /// 120 and Y 24.
        /// </summary>
        private void pnlNumbers_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.Clear(Theme.ArrowBackColor);

            if (NumberOfQuestions > 0)
            {
                for (int i = 0; i < NumberOfQuestions; i++)
                {
                    if (IsItemOnScreen(i))
                    {
                        string sNum = string.Format("{0}", i + 1);
                        SizeF stringSize = e.Graphics.MeasureString(sNum, fnt);
                        // Text is centred by measuring the string and subtracting half its size
                        // from the cell's centre.
                        PointF location = new PointF((float)numSize.Width * i + (float)numSize.Width / 2 - stringSize.Width / 2, (float)8 + (float)numSize.Height / 2 - stringSize.Height / 2);

                        Rectangle r = new Rectangle(numSize.Width * i, 8, numSize.Width, numSize.Height);

                        if (i < _iSelectedQuestion)
                        {
                            using (Brush txtBrush = new SolidBrush(Theme.DarkBackColour))
                            {
                                e.Graphics.DrawImageUnscaled(bmpDone, r.Location);
                                e.Graphics.DrawString(sNum, fnt, txtBrush, location);
                            }
                        }
                        else if (i == _iSelectedQuestion)
                        {
                            e.Graphics.DrawImageUnscaled(bmpCurrent, r.Location);
                            using (Brush txtBrush = new SolidBrush(Theme.NavigationBrush))
                            {
                                e.Graphics.DrawString(sNum, fnt, txtBrush, location);
                            }
                        }
                        else
                        {
                            using (Brush txtBrush = new SolidBrush(Theme.ForeColour))
                            {
                                e.Graphics.DrawImageUnscaled(bmpNotYet, r.Location);
                                e.Graphics.DrawString(sNum, fnt, txtBrush, location);
                            }
                        }

                    }
                }
            }
        }

        #endregion UI Functions

        #region Properties

        public int NumberOfQuestions
        {
            // Setting the count recomputes the layout the same way as OnResize, then re-centres on
            // the current question. With no selection yet, question 0 is positioned and thereby
            // becomes the stored selection.
            set
            {
                _NumberOfQuestions = value;

                pnlDisplayCont.Width = this.Width - (pnlDisplayCont.Location.X * 2);


                if (NumberOfQuestions * numSize.Width > pnlDisplayCont.Width)
                {
                    drawArrows = true;
                    pnlNumbers.Width = NumberOfQuestions * numSize.Width;
                    iLeftOffset = 0;
                }
                else
                {
                    drawArrows = false;
                    pnlNumbers.Width = pnlDisplayCont.Width;
                    iLeftOffset = (pnlDisplayCont.Size.Width / 2) - (_NumberOfQuestions * numSize.Width / 2);
                }

                pnlNumbers.Width = NumberOfQuestions * numSize.Width;

                if (this._iSelectedQuestion > -1)
                {
                    PositionPanel2BasedOnSelectedQuestion(this._iSelectedQuestion);
                }
                else
                {
                    PositionPanel2BasedOnSelectedQuestion(0);
                }

                this.Invalidate();
            }

            get { return _NumberOfQuestions; }
        }

        public int SelectedQuestion
        {
            // Changes are applied only while the stored selection lies within 0 to
            // NumberOfQuestions - 1 and differs from the new value; setting it here does not raise
            // SelectionChanged.
            set
            {
                if (_iSelectedQuestion >= 0 && _iSelectedQuestion < NumberOfQuestions && _iSelectedQuestion != value)
                {
                    _iSelectedQuestion = value;
                    this.PositionPanel2BasedOnSelectedQuestion(_iSelectedQuestion);
                    pnlNumbers.Invalidate();
                    this.SetArrows(Point.Empty, true, false);
                }
            }

            get { return _iSelectedQuestion; }
        }

        /// <summary>
        /// When false, clicks on the numbers are ignored, but the arrows still scroll.
        /// </summary>
        public bool bAllowNumberSelection
        {
            set
            {
                _bAllowNumberSelection = value;
            }
            get
            {
                return _bAllowNumberSelection;
            }
        }

        #endregion Properties

        /// <summary>
        /// The control itself paints only the margins; the arrows sit at X 0 and at the container's
        /// right edge, and the numbers are painted by the inner panel.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            e.Graphics.Clear(Theme.ArrowBackColor);

            if (drawArrows)
            {
                e.Graphics.DrawImageUnscaled(bmpLeftArrow, 0, 0);
                e.Graphics.DrawImageUnscaled(bmpRightArrow, pnlDisplayCont.Right, 0);
            }
        }

        /// <summary>
        /// Renders every image once. Number cells use a rounded button shape inset 1 pixel on each
        /// side, with a different colour pair for done, current and not yet. Arrow images are as
        /// wide as the left margin and as tall as the control at construction time, so later
        /// resizes keep that size.
        /// </summary>
        private void CreateBitmaps()
        {
            // Numbers
            bmpDone = new Bitmap(numSize.Width, numSize.Height);
            bmpCurrent = new Bitmap(numSize.Width, numSize.Height);
            bmpNotYet = new Bitmap(numSize.Width, numSize.Height);

            using (GraphicsPath shape = DrawingUtils.CreateButtonPath(new Rectangle(1, 0, numSize.Width - 2, numSize.Height), Theme.ButtonCornerRadius, Theme.circular))
            {
                using (Graphics gq = Graphics.FromImage(bmpDone))
                {
                    gq.Clear(Theme.ArrowBackColor);
                    DrawingUtils.Drawbck(gq, Theme.QNumDoneBackColor, Theme.QNumDoneBackColorDark, shape);
                }

                using (Graphics gq = Graphics.FromImage(bmpCurrent))
                {
                    gq.Clear(Theme.ArrowBackColor);
                    DrawingUtils.Drawbck(gq, Theme.ArrowForeColor, Theme.ArrowForeColorDark, shape);
                }

                using (Graphics gq = Graphics.FromImage(bmpNotYet))
                {
                    gq.Clear(Theme.ArrowBackColor);
                    DrawingUtils.Drawbck(gq, Theme.DarkBackColour, Theme.VDarkBackColour, shape);
                }
            }

            // Arrows
            bmpLeftArrowDefault = new Bitmap(pnlDisplayCont.Left, this.Height);
            bmpRightArrowDefault = new Bitmap(pnlDisplayCont.Left, this.Height);
            using (Graphics gx = Graphics.FromImage(bmpLeftArrowDefault))
            {
                gx.Clear(Theme.ArrowBackColor);
                using (GraphicsPath pW = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointLEFT, new Rectangle(0, 0, pnlDisplayCont.Left, this.Height)))
                {
                    this.DrawArrow(gx, pW, Theme.ArrowForeColor, false);
                }
            }

            using (Graphics gx = Graphics.FromImage(bmpRightArrowDefault))
            {
                gx.Clear(Theme.ArrowBackColor);
                using (GraphicsPath pW = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointRIGHT, new Rectangle(0, 0, pnlDisplayCont.Left, this.Height)))
                {
                    this.DrawArrow(gx, pW, Theme.ArrowForeColor, false);
                }
            }

            bmpLeftArrowDisabled = new Bitmap(bmpLeftArrowDefault.Width, bmpLeftArrowDefault.Height);
            using (Graphics gx = Graphics.FromImage(bmpLeftArrowDisabled))
            {
                gx.Clear(Theme.ArrowBackColor);
                using (GraphicsPath pW = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointLEFT, new Rectangle(0, 0, pnlDisplayCont.Left, this.Height)))
                {
                    this.DrawArrow(gx, pW, Theme.ArrowDisabledColor, false);
                }
            }

            bmpRightArrowDisabled = new Bitmap(bmpLeftArrowDefault.Width, bmpLeftArrowDefault.Height);
            using (Graphics gx = Graphics.FromImage(bmpRightArrowDisabled))
            {
                gx.Clear(Theme.ArrowBackColor);
                using (GraphicsPath pW = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointRIGHT, new Rectangle(0, 0, pnlDisplayCont.Left, this.Height)))
                {
                    this.DrawArrow(gx, pW, Theme.ArrowDisabledColor, false);
                }
            }

            bmpLeftArrowHighlighted = new Bitmap(bmpLeftArrowDefault.Width, bmpLeftArrowDefault.Height);
            using (Graphics gx = Graphics.FromImage(bmpLeftArrowHighlighted))
            {
                gx.Clear(Theme.ArrowBackColor);
                using (GraphicsPath pW = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointLEFT, new Rectangle(0, 0, pnlDisplayCont.Left, this.Height)))
                {
                    this.DrawArrow(gx, pW, Theme.ArrowForeColor, true);
                }
            }

            bmpRightArrowHighlighted = new Bitmap(bmpLeftArrowDefault.Width, bmpLeftArrowDefault.Height);
            using (Graphics gx = Graphics.FromImage(bmpRightArrowHighlighted))
            {
                gx.Clear(Theme.ArrowBackColor);
                using (GraphicsPath pW = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointRIGHT, new Rectangle(0, 0, pnlDisplayCont.Left, this.Height)))
                {
                    this.DrawArrow(gx, pW, Theme.ArrowForeColor, true);
                }
            }


            // The pressed images use the same colour and border as the highlighted ones.
            bmpLeftArrowDown = new Bitmap(bmpLeftArrowDefault.Width, bmpLeftArrowDefault.Height);
            using (Graphics gx = Graphics.FromImage(bmpLeftArrowDown))
            {
                gx.Clear(Theme.ArrowBackColor);
                using (GraphicsPath pW = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointLEFT, new Rectangle(0, 0, pnlDisplayCont.Left, this.Height)))
                {
                    this.DrawArrow(gx, pW, Theme.ArrowForeColor, true);
                }
            }

            bmpRightArrowDown = new Bitmap(bmpLeftArrowDefault.Width, bmpLeftArrowDefault.Height);
            using (Graphics gx = Graphics.FromImage(bmpRightArrowDown))
            {
                gx.Clear(Theme.ArrowBackColor);
                using (GraphicsPath pW = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointRIGHT, new Rectangle(0, 0, pnlDisplayCont.Left, this.Height)))
                {
                    this.DrawArrow(gx, pW, Theme.ArrowForeColor, true);
                }
            }
        }

        /// <summary>
        /// With the circular theme the arrow shades from the given colour at its centre to a
        /// translucent grey at its edge; otherwise it is filled solid. A 2 pixel border is added
        /// for the highlighted and pressed looks.
        /// </summary>
        private void DrawArrow(Graphics g, GraphicsPath path, Color c, bool bDrawBorder)
        {
            g.SmoothingMode = SmoothingMode.AntiAlias;

            if (Theme.circular)
            {
                using (PathGradientBrush pgb = new PathGradientBrush(path.PathPoints, WrapMode.Clamp))
                {
                    pgb.CenterColor = c;
                    pgb.SurroundColors = new Color[] { System.Drawing.Color.FromArgb(64, 80, 80, 80) };
                    g.FillPath(pgb, path);
                }

            }
            else
            {
                using (Brush brushForeGround = new SolidBrush(c))
                {
                    g.FillPath(brushForeGround, path);
                }
            }

            if (bDrawBorder)
            {
                using (Pen pen = new Pen(Theme.ArrowBorderColor, 2))
                {
                    g.DrawPath(pen, path);
                }
            }
        }

        /// <summary>
        /// Fills the ellipse that fits rect with a radial gradient from colForegrnd at the centre
        /// to colBackgrnd at the rim.
        /// </summary>
        private void Drawbck(Graphics g, Color colForegrnd, Color colBackgrnd, Rectangle rect)
        {
            using (GraphicsPath path = new GraphicsPath())
            {
                path.AddEllipse(rect);

                using (PathGradientBrush pgb = new PathGradientBrush(path))
                {
                    pgb.CenterColor = colForegrnd;
                    pgb.SurroundColors = new Color[] { colBackgrnd };
                    g.FillEllipse(pgb, rect);
                }
            }
        }

        #region Component Designer generated code

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private IContainer components = null;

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
        /// The container starts at X 40, leaving that margin for each arrow, and AutoScaleMode None
        /// keeps the pixel sizes fixed so they match the 48 pixel cells and the bitmap sizes.
        /// </summary>
        private void InitializeComponent()
        {
            this.pnlDisplayCont = new DoubleBufferedPanel();
            this.pnlNumbers = new DoubleBufferedPanel();
            this.pnlDisplayCont.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel1
            // 
            this.pnlDisplayCont.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.pnlDisplayCont.Controls.Add(this.pnlNumbers);
            this.pnlDisplayCont.Location = new System.Drawing.Point(40, 0);
            this.pnlDisplayCont.Name = "panel1";
            this.pnlDisplayCont.Size = new System.Drawing.Size(1200, 48);
            this.pnlDisplayCont.TabIndex = 0;
            // 
            // panel2
            // 
            this.pnlNumbers.Location = new System.Drawing.Point(0, 0);
            this.pnlNumbers.Name = "panel2";
            this.pnlNumbers.Size = new System.Drawing.Size(1199, 48);
            this.pnlNumbers.TabIndex = 0;
            // 
            // QNumberDisplay
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.Controls.Add(this.pnlDisplayCont);
            this.MinimumSize = new System.Drawing.Size(100, 48);
            this.Name = "QNumberDisplay";
            this.Size = new System.Drawing.Size(1280, 48);
            this.pnlDisplayCont.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion
    }

    /// <summary>
    /// Panel with double buffering switched on, so each repaint during scrolling is drawn off
    /// screen before it is shown.
    /// </summary>
    public class DoubleBufferedPanel : Panel
    {
        public DoubleBufferedPanel()
        {
            this.DoubleBuffered = true;
        }
    }
}
