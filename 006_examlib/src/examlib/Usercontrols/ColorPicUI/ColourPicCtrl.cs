/*
 * Lets a candidate draw on a picture answer, with a palette at the left and a picture box to its
 * right. Dragging on the picture draws pen or eraser lines, and Fill mode flood-fills a region.
 * Setting a question stores its ColourPic answer and displays it. DisplayControl configures the
 * palette and pens, then queues a thread-pool job that loads the background attachment and hands
 * it back to the UI thread through redrawPic2. Strokes go into the answer's resultingImg, so they
 * persist across redisplays until Reset clears it, and palette colour and width events update the
 * pens and are re-raised to outside listeners.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;

using ClientExam.GeneralUseControls;
using Cursor = System.Windows.Forms.Cursor;
using Rectangle = System.Drawing.Rectangle; 
using System.Drawing.Imaging;
using examlib.UserControls.ColorPicUI;

using System.Runtime.InteropServices;
using utils;

namespace examlib.UserControls.ColorPicUI {
    // <summary>
    // class will draw the Pic and provide a pallatte.
    // </summary>
    public class ColourPicCtrl:CustomUserControl {
        #region Initialise Component
        private System.ComponentModel.IContainer components;
        protected System.Windows.Forms.PictureBox pictureBox1;
        protected Palette palette1;

        /// <summary>
        /// Built from the cursor resource for the current draw mode, and stays null until the mode
        /// first changes.
        /// </summary>
        private Bitmap CursorBitmap=null;

        private Pen CurrentPen=null;

        /// <summary>
        /// Colour for Eraser mode, right-button strokes in Pen mode and right-click fills.
        /// </summary>
        private Pen ErasePen=null;

        /// <summary>
        /// Fill colour for the blank bitmaps made by setupDefaultBack; it follows the erase colour
        /// only in edit mode.
        /// </summary>
        private Pen ResetPen=null;

        private PaletteConfig.DrawType Mode=PaletteConfig.DrawType.Pen;

        protected examdata.client.examProperties.answers.ColourPic _answer=null;

        protected bool inEditMode=false;

        private List<Control> AnswerRenderings=new List<Control>();

        /// <summary>
        /// Set once the palette has been configured; in edit mode it stays false so every display
        /// reloads the palette config.
        /// </summary>
        Boolean drawn=false;

        /// <summary>
        /// Last point of the current stroke; -1 means no stroke is in progress, so the next press
        /// or drag starts a new one.
        /// </summary>
        int iOldX=-1;

        int iOldY=-1;
    
        #endregion
        #region Constructor Destructor

        public ColourPicCtrl() {
            InitializeComponent();

            inEditMode=false;

            palette1=new Palette(new PaletteConfig());
            palette1.Location=new System.Drawing.Point(0, 0);
            palette1.Anchor=((System.Windows.Forms.AnchorStyles) ((System.Windows.Forms.AnchorStyles.Top|System.Windows.Forms.AnchorStyles.Left)));
            Controls.Add(palette1);
            // make visible else you wont see it
            palette1.Visible=true;
            // add the events from the palette control
            palette1.PenWidthChange+=palette1_PenWidthChange;
            palette1.ForeColorChange+=palette1_PenChange;
            palette1.EraseColorChange+=palette1_ErasePenChange;
            palette1.DrawModeChange+=palette1_DrawModeChange;
            palette1.ResetPicChange+=palette1_ResetPicChange;

            // Reading Handle forces the window handle to exist, which the InvokeRequired check and
            // BeginInvoke in redrawPic2 need when the redraw arrives from the thread pool.
            var h=Handle;
        }
        #endregion
        #region Methods

        internal override string HowToStr() {
            return ClientExam.ClientShell.getLanguagePhrase("Left or Right Click a color to select it for Drawing.");
        }


        internal override void OnScroll(Object sender, ScrollEventArgs e) {
        }

        protected void palette1_DrawModeChange(Object sender, DrawModeChangeEventArgs e) {
            Mode=e.Mode;
            switch(Mode) {
            case PaletteConfig.DrawType.Pen   : CursorBitmap=ClientExam.Properties.Resources.PenMouse; break;
            case PaletteConfig.DrawType.Eraser : CursorBitmap=ClientExam.Properties.Resources.eraserMouse; break;
            case PaletteConfig.DrawType.Fill  : CursorBitmap=ClientExam.Properties.Resources.fillMouse; break;
            }
            // For a mode not matched above the previous bitmap is kept; white pixels become
            // transparent before the bitmap is turned into a cursor.
            if(CursorBitmap != null) {
                CursorBitmap.MakeTransparent(Color.White);
                Cursor NewCursor=new Cursor(CursorBitmap.GetHicon());
                pictureBox1.Cursor=NewCursor;
            }
        }

        protected void palette1_ResetPicChange(Object sender, EventArgs e) {
            // Dropping the edited image makes redrawPic2 rebuild it from the background image, or
            // from a blank bitmap when there is none.
            _answer.resultingImg=null;
            redrawPicture();
            pictureBox1.Invalidate();
        }
        #endregion
        #region Colour Picker
        public event ColorChangeEventHandler ForeColorChange;
        protected virtual void palette1_PenChange(Object sender, ColorChangeEventArgs e) {
            CurrentPen.Color=e.color;
            if(ForeColorChange != null) { ForeColorChange(this, e); }
        }

        public event ColorChangeEventHandler EraseColorChange;
        protected virtual void palette1_ErasePenChange(Object sender, ColorChangeEventArgs e) {
            ErasePen.Color=e.color;
            // Only the editor lets the erase colour also become the blank background colour.
            if(inEditMode){
              ResetPen.Color = e.color;
            }
            if(EraseColorChange != null) { EraseColorChange(this, e); }
        }

        public event PenWidthChangeEventHandler PenWidthChange;
        protected virtual void palette1_PenWidthChange(Object sender, PenWidthChangeEventArgs e) {
            // One width is shared by the drawing, erasing and blank-background pens.
            CurrentPen.Width=e.width;
            ErasePen.Width=e.width;
            ResetPen.Width=e.width;
            if(PenWidthChange != null) { PenWidthChange(this, e); }
        }
        #endregion

        #region Question Methods
        protected override void setQuestionToDisplay(examdata.client.examProperties.Question value) {
            // mae sure this is an answer of the type we understand !
            if(value != null && value.answerDetail is examdata.client.examProperties.answers.ColourPic) {
                _question=value;
                _answer=(examdata.client.examProperties.answers.ColourPic) _question.answerDetail;
                UpdateLayout();
                Display();
            }
        }

        protected override void UpdateLayoutControl() {
            var likePage=QuestionToDisplay;
        }
        #endregion

        protected override void DisplayControl() {
            SuspendLayout();
            DrawingControl.SuspendDrawing(this);
            BackColor=_answer.BackColor;
            Font=Usercontrols.DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);

            this.BackgroundImage = null;
            if (!drawn) {
                if(!inEditMode){
                  drawn = true;
                }

                // A missing palette config is created on the answer itself, because the pens below
                // read their default colours from it.
                if(_answer.PaletteObj==null) {
                    _answer.PaletteObj=new PaletteConfig();
                }
                palette1.config=_answer.PaletteObj;

                palette1.Display();
            }

            // Pens are created only on the first display, so colour and width chosen later on the
            // palette survive redisplays.
            if(ErasePen == null) {
                ErasePen=new Pen(_answer.PaletteObj.DefaultBackColor);
                ErasePen.StartCap=System.Drawing.Drawing2D.LineCap.Round;
                ErasePen.EndCap=System.Drawing.Drawing2D.LineCap.Round;
            }


            if(ResetPen == null) {
                ResetPen = new Pen(_answer.PaletteObj.DefaultBackColor);
                ResetPen.StartCap = System.Drawing.Drawing2D.LineCap.Round;
                ResetPen.EndCap = System.Drawing.Drawing2D.LineCap.Round;
            }

            if(CurrentPen == null) {
                CurrentPen=new Pen(_answer.PaletteObj.DefaultForeColor);
                CurrentPen.StartCap=System.Drawing.Drawing2D.LineCap.Round;
                CurrentPen.EndCap=System.Drawing.Drawing2D.LineCap.Round;
            }

            // The picture loads asynchronously, so the resize in redrawPic2 happens after this
            // method has returned.
            redrawPicture();

            pictureBox1.Location=new Point(palette1.Right, 0);

            DrawingControl.ResumeDrawing(this);
            ResumeLayout();
            OnLayoutAnswerControl(new Object(), EventArgs.Empty);

        }

       void redrawPicture() {
            System.Threading.ThreadPool.QueueUserWorkItem(ThreadedReDrawPic);
        }
  
        /// <summary>
        /// Runs on a thread-pool thread, so the attachment lookup and image building stay off the
        /// UI thread; a null image means there is no background.
        /// </summary>
        private void ThreadedReDrawPic(Object obj)
        {
          AttachmentItem BackgroundImgItem=null;
          BackgroundImgItem = _answer.massStore.getFileStore().getFileByID(_answer.getBackgroundImageID());
          Image imgTemp = null;
          if (BackgroundImgItem != null)
          {
            imgTemp = BackgroundImgItem.getImageObject();
          }
          redrawPic2(imgTemp);
        }

        delegate void delredrawPic2(Image im);
        private void redrawPic2(Image im)
        {
          // On the first call from the thread pool, this re-queues the same method on the UI
          // thread with the loaded image and returns.
          if (pictureBox1.InvokeRequired)
          {
            pictureBox1.BeginInvoke(new delredrawPic2(redrawPic2), new Object[]{im});
            return;
          }

          // When enabled, the user may draw, so the answer's own resultingImg is shown and is
          // created if missing. When disabled, as in edit mode or when locked for marking, the
          // picture only shows the saved result, else the background, else a new blank bitmap that
          // is not stored.
          if (pictureBox1.Enabled)
          {
            if (_answer.resultingImg == null && im != null)
            {
              // Cloning makes the strokes land on a copy, not on the image object the attachment
              // returned.
              _answer.resultingImg = (Image)im.Clone();
            }
            if (_answer.resultingImg == null)
            {
              _answer.resultingImg = setupDefaultBack();
            }
            if (_answer.resultingImg != null)
            {
              pictureBox1.Image = _answer.resultingImg;
            }
          }
          else if (_answer.resultingImg != null)
          {
            pictureBox1.Image = _answer.resultingImg;
          }
          else if (im != null)
          {
            pictureBox1.Image = im;
          }
          else
          {
            pictureBox1.Image = setupDefaultBack();
          }
          // The control spans to the picture's right edge and down to the taller of picture and
          // palette; for example, a picture bottom of 300 and a palette bottom of 420 give a
          // height of 420.
          int maxHeight = pictureBox1.Bottom > palette1.Bottom ? pictureBox1.Bottom : palette1.Bottom;
          Size = new Size(pictureBox1.Right, maxHeight);
          OnLayoutAnswerControl(new Object(), EventArgs.Empty);
        }

        private Image setupDefaultBack()
        {
          // An unset MinSize falls back to StaticValues.minSize and is written back to the answer.
          if (_answer.MinSize == System.Drawing.Size.Empty)
          {
            _answer.MinSize = StaticValues.minSize;
          }
          Size newSize = _answer.MinSize;
          Image result = new Bitmap(newSize.Width, newSize.Height);
          using (var gfx = Graphics.FromImage(result))
          {
            // Relies on ResetPen existing; DisplayControl creates it before it queues the redraw.
            gfx.Clear(ResetPen.Color);
          }

          return result;
        }


        protected override void ControlShutDown() {
            CurrentPen=null;
            AnswerRenderings.Clear();
            // The image is detached before the picture box and palette are disposed.
            pictureBox1.Image=null;
            pictureBox1.Dispose();
            if(palette1 != null) { palette1.Dispose(); }
        }

        // <summary>
        // allow the display to me locked for marking.
        // </summary>
        internal override void lockDisplayforMarking(Boolean lockDisplay){
          // A disabled picture box gets no mouse input, and redrawPic2 then only shows images
          // instead of creating resultingImg.
          pictureBox1.Enabled = !lockDisplay;
          palette1.Enabled = !lockDisplay;
        }

        #region draw events
        // <summary>
        // draw on the Picture box
        // </summary>
        private void pictureBox1_MouseMove(System.Object sender, System.Windows.Forms.MouseEventArgs e) {
            MouseButtons buttons=e.Button;

            switch(buttons) {
            case MouseButtons.Left : { DoDrawLogic(ref iOldX, ref iOldY, e.X, e.Y, false, false); break; }
            case MouseButtons.Right: { DoDrawLogic(ref iOldX, ref iOldY, e.X, e.Y, true, false); break; }
            // Moving with no button pressed ends the stroke, so the next press does not join a
            // line to the old point.
            default                : { iOldY=iOldX=-1; break; }
            }
        }

        // <summary>
        // draw on the Picture box
        // </summary>
        private void pictureBox1_MouseDown(System.Object sender, System.Windows.Forms.MouseEventArgs e) {
            MouseButtons buttons=e.Button;

            switch(buttons) {
            case MouseButtons.Left : { DoDrawLogic(ref iOldX, ref iOldY, e.X, e.Y, false, true); break; }
            case MouseButtons.Right: { DoDrawLogic(ref iOldX, ref iOldY, e.X, e.Y, true, true); break; }
            default                : { iOldY=iOldX=-1; break; }
            }
        }

        /// <summary>
        /// Press and drag both pass the iOldX/iOldY fields by ref, so updating OldX/OldY moves the
        /// stroke's last point. For example, a press at (10,20) with no stroke sets the last point
        /// there and draws a zero-length line that the round caps show as a dot. A drag to (15,20)
        /// then draws from (10,20) to (15,20).
        /// </summary>
        private void DoDrawLogic(ref int OldX, ref int OldY, int X, int Y, bool rightButton, bool IsMouseDown) {
            PictureHasBeenEdited();

            if(OldX == -1) {
                OldX=X;
                OldY=Y;
            }

            if(pictureBox1.Image == null) {
                // Fallback when no image is shown yet, sized to the whole control.
                pictureBox1.Image=new Bitmap(Size.Width, Size.Height);
            }

            // drawing normal means draw and the other means erase
            PaletteConfig.DrawType UseMode=Mode;
            // In Pen mode the right button erases; in Fill mode it fills with the erase colour
            // instead.
            if(rightButton && UseMode == PaletteConfig.DrawType.Pen) { UseMode=PaletteConfig.DrawType.Eraser; }

            switch(UseMode) {
            case PaletteConfig.DrawType.Eraser:
            case PaletteConfig.DrawType.Pen  : {
                Pen DrawingPen;
                if(UseMode == PaletteConfig.DrawType.Eraser) { DrawingPen=ErasePen; }
                else { DrawingPen=CurrentPen; }
                using(var gfx = Graphics.FromImage(pictureBox1.Image)) {
                    gfx.DrawLine(DrawingPen, iOldX, iOldY, X, Y);
                    pictureBox1.Invalidate();
                    OldX=X;
                    OldY=Y;
                }
                break;
            }

            case PaletteConfig.DrawType.Fill: {
                // floodfill
                if(X < 0 || Y < 0 || X >= pictureBox1.Image.Width || Y >= pictureBox1.Image.Height) { break; }
                if(rightButton) { FloodFill((Bitmap) pictureBox1.Image, X, Y, ErasePen.Color); }
                else { FloodFill((Bitmap) pictureBox1.Image, X, Y, CurrentPen.Color); }
                pictureBox1.Invalidate();
                break;
            }
            }
        }


        // <summary>
        // flood fill.
        // works on a copy of the pixel data using a queue and
        // copies the result back into the bitmap.
        // </summary>
        public void FloodFill(Bitmap bitmap, int x, int y, Color color)
        {
          Rectangle rect = new Rectangle(0, 0, bitmap.Width, bitmap.Height);
          BitmapData data = bitmap.LockBits(rect, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb);
          // LockBits yields 32-bit ARGB pixels whatever the stored format, so one row is Stride/4
          // ints and pixel (x,y) sits at index x + y*Stride/4.
          int[] grid = new int[data.Stride / 4 * data.Height];
          Marshal.Copy(data.Scan0, grid, 0, grid.Length);
          try
          {
            LinkedList<Point> q = new LinkedList<Point>();

            // Get the fill color value
            int fillColorValue = color.ToArgb();

            // The color we are filling in
            int pix = grid[x + y * data.Stride / 4];

            // Set the starting color
            grid[x + y * data.Stride / 4] = fillColorValue;

            // Detect if we are done
            if (pix != fillColorValue)
            {
              // Enqueue the first node
              q.AddLast(new Point(x, y));
              // This is a breadth-first fill over the four direct neighbours. Each matching pixel
              // is recoloured as it is queued, so no pixel is queued twice. On a 3x1 white bitmap
              // filled red from (0,0), (1,0) is coloured and queued, then (2,0), and the queue
              // empties. The pix check above is needed, because if the start already had the fill
              // colour, recoloured pixels would keep matching and the loop would never end.
              Point[] offset = new Point[4]{new Point(0, -1),
                                    new Point(0, 1),
                                    new Point(-1, 0),
                                    new Point(1, 0)};

              // process the queue
              while (q.Count > 0)
              {
                // Get the front item off the queue
                Point current = q.First.Value;
                q.RemoveFirst();

                foreach (Point off in offset)
                {
                  // Calculate
                  Point location = new Point(current.X + off.X,
                                             current.Y + off.Y);

                  // Bounds check
                  if (location.X >= 0 && location.Y >= 0 &&
                      location.X < data.Width && location.Y < data.Height)
                  {
                    // Check if we should color it - match the color we are filling in
                    if (grid[location.X + location.Y * data.Stride / 4] == pix)
                    {
                      q.AddLast(location);
                      // Set the color
                      grid[location.X + location.Y * data.Stride / 4] = fillColorValue;
                    }
                  }
                } // foreach
              } // while
            }
            // The changed grid is copied back while the bits are still locked for ReadWrite, so
            // unlocking writes it into the bitmap.
            Marshal.Copy(grid, 0, data.Scan0, grid.Length);
          }
          catch (Exception ex)
          {
            // Failures are logged rather than rethrown, and the bitmap is still unlocked below.
            Log.LogMessage("exam.client.coloupiccontrol",LogLevel.ERROR,"exception in FloodFill error={0}",ex);
          }
          bitmap.UnlockBits(data);
        }


        #endregion
        #region Odd Methods
        /// <summary>
        /// Called at the start of every stroke or fill; it does nothing here, so subclasses can
        /// react to edits.
        /// </summary>
        protected virtual void PictureHasBeenEdited() {
            // override and do anything, e.g. dirty flag.
        }

        public void UpdatePaletteDisplay() {
            Display();
        }
        #endregion
        #region Control Logic
        protected override void Dispose(bool disposing) {
            if(disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();

            // pictureBox1
            this.pictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.pictureBox1.Location = new System.Drawing.Point(75, 0);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(100, 50);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.pictureBox1.TabIndex = 0;
            this.pictureBox1.TabStop = false;
            this.pictureBox1.MouseDown += new System.Windows.Forms.MouseEventHandler(this.pictureBox1_MouseDown);
            this.pictureBox1.MouseMove += new System.Windows.Forms.MouseEventHandler(this.pictureBox1_MouseMove);

            // ColourPicCtrl
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSize = true;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.Controls.Add(this.pictureBox1);
            this.Name = "ColourPicCtrl";
            this.Size = new System.Drawing.Size(178, 53);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
