/*
 * A single tile or box in a drag-and-drop question, placed and sized from its ItemLocation times a
 * display scale. Its image loads on a thread-pool thread and is drawn, with the text and a frame
 * coloured by its DraggableType, into a cached bitmap that is rebuilt after each change. The
 * control only tracks whether a drag is under way and forwards mouse events. Its parent moves it,
 * calls GeneratePlaceholder and closePlaceholder around a drag, and calls swapItemObj to exchange
 * contents with a slot. Draggable is recomputed from the type and whether the item is empty
 * whenever the value changes.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using examdata;
using examdata.client.examProperties.answers;
using utils;

namespace examlib.UserControls.Draggable
{
    public class DraggableItemControl : UserControl
    {
        #region properties
        /// <summary>
        /// IDs come from a static counter shared by all instances; the getter post-increments, so
        /// the first control gets 0, the next 1.
        /// </summary>
        public int ID { get; set; }
        static int _newID = 0;
        public static int newID { get { return _newID++; } }
        Image _cacheImage = null;
        /// <summary>
        /// True only between a mouse down on a draggable item and the matching mouse up.
        /// </summary>
        bool _dragging = false;
        public bool Dragging { get { return _dragging; } }
        private bool _draggable = false;
        private Color col;
        private bool HighLight;

        /// <summary>
        /// Turning Draggable off also ends any drag under way.
        /// </summary>
        public bool Draggable
        {
            get { return _draggable; }
            set
            {
                if (!value) _dragging = false;
                _draggable = value;
            }
        }
        public ItemLocation Value { get; set; }
        public DraggableType itemType { get; set; }
        stores.IExamMassStore massStore;
        bool EditMode { get; set; }
        #endregion

        /// <summary>
        /// Copies type, edit mode, highlight, scale and font, and passes the same Value object, so
        /// the copy shows the same content at the same place.
        /// </summary>
        public DraggableItemControl(stores.IExamMassStore p_massStore, DraggableItemControl toCopy) :
            this(p_massStore, toCopy.Value, toCopy.itemType, toCopy.EditMode,
            toCopy.HighLight, toCopy.displayScale, toCopy.Font)
        {

        }
        /// <summary>
        /// Only this overload sets col, the frame colour of storyboard boxes outside edit mode.
        /// </summary>
        public DraggableItemControl(stores.IExamMassStore p_massStore,
            ItemLocation item,
            DraggableType dragType, bool p_EditMode, bool p_HighLight, double p_displayScale, Font _font,
            Color p_col)
            : this(p_massStore, item, dragType, p_EditMode, p_HighLight, p_displayScale, _font)
        {
            this.col = p_col;
        }
        double displayScale = 1.0;
        public DraggableItemControl(stores.IExamMassStore p_massStore,
            ItemLocation item,
            DraggableType dragType, bool p_EditMode, bool p_HighLight, double p_displayScale, Font _font)
        {
            // Set before setupDisplay, which scales this font by displayScale.
            Font = _font;
            this.massStore = p_massStore;
            this.ID = newID;
            InitializeComponent();

            this.Value = item;
            // The image load is queued before the remaining fields are set; the worker reads only
            // Value.
            loadImage();

            EditMode = p_EditMode;
            this.HighLight = p_HighLight;
            displayScale = p_displayScale;

            // Outside edit mode, storyboard boxes and empty user slots cannot be dragged;
            // setupDisplay repeats the test through checkValue, where an empty item of any type is
            // made non-draggable.
            if (!this.EditMode && (dragType == DraggableType.BACKGROUND || (dragType == DraggableType.USER && ((Item)item).isNull())))
            {
                Draggable = false;
            }
            else
            {
                Draggable = true;
            }
            itemType = dragType;

            this.BackColor = Color.White;
            // User paint with double buffering lets OnPaint draw the cached bitmap without
            // flicker.
            base.SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.DoubleBuffer, true);
            setupDisplay();
        }

        #region image loading
        /// <summary>
        /// _imgLock guards storeImg, imageLoaded, _loadGen and _cacheImage, which both the load
        /// thread and the UI thread touch.
        /// </summary>
        readonly object _imgLock = new object();
        int _loadGen = 0;
        /// <summary>
        /// Each call starts a new generation; a worker whose generation is no longer current
        /// discards its image, so with quick successive swaps the newest value wins even if an
        /// older load finishes last.
        /// </summary>
        private void loadImage()
        {
            int gen;
            lock (_imgLock)
            {
                imageLoaded = false;
                gen = ++_loadGen;
            }
            System.Threading.ThreadPool.QueueUserWorkItem(ThreadedLoadImage, gen);
        }
        void ThreadedLoadImage(object obj)
        {
            // Runs outside the lock so a slow load does not block painting.
            Image img = ((Item)Value).getImage();
            lock (_imgLock)
            {
                if ((int)obj != _loadGen)
                    return;
                storeImg = img;
                // A null image leaves imageLoaded false, and OnPaint then draws no image.
                if (storeImg != null)
                    imageLoaded = true;
            }
            resetCacheImg();
        }
        #endregion

        #region display
        private void setupDisplay()
        {
            // With displayScale 0.5, an item at (200,100) sized 120x80 is placed at (100,50) sized
            // 60x40, and its font size is halved as well.
            this.Location = new Point(
                (int)(Value.Location.X * displayScale), (int)(Value.Location.Y * displayScale));
            this.Size = new Size(
                (int)(Value.Size.Width * displayScale), (int)(Value.Size.Height * displayScale));
            this.Anchor = AnchorStyles.Top | AnchorStyles.Left;
            this.Font = new Font(this.Font.FontFamily, this.Font.Size * (float)displayScale, this.Font.Style);

            checkValue(this);
        }
        /// <summary>
        /// Drops the cached bitmap so the next paint rebuilds it; Invalidate goes through
        /// BeginInvoke when called from the load thread.
        /// </summary>
        private void resetCacheImg()
        {
            lock (_imgLock)
            {
                if (_cacheImage != null)
                    _cacheImage.Dispose();
                _cacheImage = null;
            }
            if (this.InvokeRequired)
                this.BeginInvoke(new MethodInvoker(this.Invalidate));
            else
                this.Invalidate();
        }
        #endregion

        /// <summary>
        /// Called on the drop target with the dragged item. The target's content is copied into
        /// tmpItem first because setValue overwrites this.Value; the target then takes the dragged
        /// item's content and the dragged item receives the copy. Only USER items are rewritten, so
        /// an ANSWER tile dropped on a slot fills the slot and stays unchanged, while USER onto
        /// USER swaps.
        /// </summary>
        public void swapItemObj(DraggableItemControl fromObj)
        {
            Log.LogMessage("exam.client.dragitem", LogLevel.INFO, "swap this ID={0} ImgId={1} with ID={2} imgId={3}",
                this.ID, ((Item)Value).ImageID, fromObj.ID, ((Item)fromObj.Value).ImageID);
            var tmpItem = new Item(massStore, ((Item)Value).Text, ((Item)Value).ImageID);
            
            if (itemType == DraggableType.USER)
            {
                setValue(this, fromObj.Value);
            }
            resetCacheImg();

            // fromValue by reference so dont delete from obj first
            if (fromObj.itemType == DraggableType.USER)
            {
                setValue(fromObj, tmpItem);
            }
        }
        /// <summary>
        /// Applies the new content, then re-checks whether the control may be dragged and starts a
        /// fresh image load.
        /// </summary>
        private static void setValue(DraggableItemControl fromObj, Item tmpItem)
        {
            ((Item)fromObj.Value).setItem(tmpItem);
            checkValue(fromObj);
            fromObj.loadImage();
        }
        /// <summary>
        /// Both branches clear the cached bitmap so the frame and content are redrawn for the new
        /// state.
        /// </summary>
        private static void checkValue(DraggableItemControl fromObj)
        {
            if (!fromObj.EditMode && (fromObj.itemType == DraggableType.BACKGROUND || ((Item)fromObj.Value).isNull()))
            {
                fromObj.Draggable = false;
                fromObj.resetCacheImg();
                return;
            }
            else
            {
                fromObj.Draggable = true;
                fromObj.resetCacheImg();
            }
        }

        /// <summary>
        /// Two items match only when both ImageID and Text are equal.
        /// </summary>
        public bool itemMatches(ItemLocation item)
        {
            return ((Item)Value).ImageID == ((Item)item).ImageID && ((Item)Value).Text == ((Item)item).Text;
        }

        DraggableItemControl origLocHolder;
        Control _parent;
        /// <summary>
        /// Adds a copy of this item to the parent at child index 0, placed from the same Value, so
        /// the start position stays visible during a drag; the null check keeps repeated mouse
        /// downs from adding more, and the parent is kept for closePlaceholder.
        /// </summary>
        public void GeneratePlaceholder()
        {
            if (origLocHolder == null)
            {
                origLocHolder = new DraggableItemControl(massStore, this);
                this.Parent.Controls.Add(origLocHolder);
                this.Parent.Controls.SetChildIndex(origLocHolder, 0);
                _parent = this.Parent;
            }
        }
        /// <summary>
        /// Does nothing when no copy exists.
        /// </summary>
        public void closePlaceholder()
        {
            if (origLocHolder != null)
            {
                _parent.Controls.Remove(origLocHolder);
                origLocHolder.Dispose();
                origLocHolder = null;
            }
        }

        #region Imagedisplaying on the control

        private Image storeImg = null;
        bool imageLoaded = false;


        const int MaxWidth = 192;
        const int MaxHeight = 192;



        /// <summary>
        /// The bitmap is built once per content change and reused on later paints; the lock keeps
        /// the load thread from replacing storeImg or dropping the cache mid-paint.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            lock (_imgLock)
            {
            if (_cacheImage == null)
            {
                Bitmap _tmp = new Bitmap(this.Size.Width, this.Size.Height);
                using (Graphics gfx = Graphics.FromImage(_tmp))
                {
                    // generate the frame
                    Pen p = null;
                    // USER slots and storyboard boxes outside edit mode start transparent, ANSWER
                    // tiles and edit-mode boxes fill with BackColor, and CORRECT items are not
                    // cleared.
                    switch (this.itemType)
                    {
                        case DraggableType.CORRECT:
                            p = new Pen(Theme.DragDropUserCol);
                            break;
                        case DraggableType.USER:
                            gfx.Clear(Color.Transparent);
                            p = new Pen(Theme.DragDropUserCol);
                            break;
                        case DraggableType.ANSWER:
                            gfx.Clear(this.BackColor);
                            p = new Pen(Theme.DragDropAnswerCol);
                            break;
                        case DraggableType.BACKGROUND:
                            if (EditMode)
                            {
                                gfx.Clear(this.BackColor);
                                p = new Pen(Theme.DragDropStoryCol);
                            }
                            else
                            {
                                gfx.Clear(Color.Transparent);
                                p = new Pen(this.col);
                            }
                            break;
                    }


                    // generate the image
                    bool loadImage = false;
                    // An ImageID of uint.MaxValue is treated as no image. The image is centred,
                    // and a negative offset is clamped to 0 so a larger image starts at the
                    // top-left corner and is clipped.
                    if (((Item)Value).ImageID != uint.MaxValue && imageLoaded)
                    {
                        // Display an image on them
                        int x = (this.Width / 2) - (storeImg.Width / 2);
                        if (x < 0) x = 0;
                        int y = (this.Height / 2) - (storeImg.Height / 2);
                        if (y < 0) y = 0;
                        gfx.DrawImage(storeImg, x, y);
                        loadImage = true;
                    }

                    // generate the text
                    if (!string.IsNullOrEmpty(((Item)Value).Text))
                    {
                        // The white mask is drawn only when no image was drawn.
                        if (!loadImage)
                        {
                            // we dont want to have the picture go behind the text so create a mask
                            gfx.FillRectangle(Brushes.White, 1, 1, Width - 2, Height - 2);
                        }
                        SizeF textSize = gfx.MeasureString(((Item)Value).Text, this.Font);

                        gfx.DrawString(((Item)Value).Text, this.Font,
                            Brushes.Black, 3, (Height / 2) - (textSize.Height / 2));
                    }


                    // The frame is drawn last so it sits above image and text; HighLight widens it
                    // to 4, and Width-1 and Height-1 keep the right and bottom edges inside the
                    // bitmap.
                    if (p != null)
                    {
                        if (HighLight)
                            p.Width = 4;
                        gfx.DrawRectangle(p, new Rectangle(0, 0, Width - 1, Height - 1));
                    }
                }
                _cacheImage = _tmp;
            }
            if (_cacheImage != null)
            {
                e.Graphics.DrawImageUnscaled(_cacheImage, 0, 0);
            }
            }
        }
        #endregion imagedisplaying on the control

        /// <summary>
        /// _dragging is set before the event is raised so the parent's handler already sees the
        /// drag.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            if (Draggable)
            {
                _dragging = true;
            }
            if (ItemMouseDown != null)
                ItemMouseDown(this, e);
        }
        /// <summary>
        /// The event is raised before _dragging is cleared, so the parent's drop handler still sees
        /// Dragging as true.
        /// </summary>
        protected override void OnMouseUp(MouseEventArgs e)
        {
            if (ItemMouseUp != null)
                ItemMouseUp(this, e);

            if (Draggable)
            {
                _dragging = false;
            }
        }
        protected override void OnMouseMove(MouseEventArgs e)
        {
            if (ItemMouseMove != null)
                ItemMouseMove(this, e);
        }

        public event MouseEventHandler ItemMouseDown;
        public event MouseEventHandler ItemMouseUp;
        public event MouseEventHandler ItemMouseMove;

        private IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.Name = "DraggableItemControl";
            this.ResumeLayout(false);
        }
    }
}
