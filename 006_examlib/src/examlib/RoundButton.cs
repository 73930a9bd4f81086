/*
 * Draws a round button whose caption comes from Text, with an optional Icon image centred over the
 * button path. The first OnPaint after construction or resize renders two background-only bitmaps,
 * one normal and one hover. Every paint then fills the path in a state colour, overlays the
 * matching bitmap, draws the icon and writes the caption below the path. Mouse enter, move and
 * leave only invalidate, and OnPaint reads the hover state from the live cursor position.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using examlib.Usercontrols;
using utils;
using examdata;

namespace examlib
{
    /// <summary>
    /// Round button with an optional icon and a caption.
    /// </summary>
    public class RoundButton : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Background-only caches with no icon baked in, so a new Icon shows on the next paint
        /// without a rebuild. Both are built together while bmpCache is null.
        /// </summary>
        private Bitmap bmpCache;
        private Bitmap bmpCachehighlight;
        private Image _icon;
        private Color half_trans_grey = Color.FromArgb(0, 128, 128, 128);
        private Color threequarterstransblack = Color.FromArgb(192, Color.Black);
        private Color transdarkgrey = Color.FromArgb(0, 64, 64, 64);
        private Color halftranslightgrey = Color.FromArgb(128, 192, 192, 192);
        private Color halftransdarkgrey = Color.FromArgb(128, 64, 64, 64);
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;

        public RoundButton()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

		    this.DoubleBuffered = true;
 
            this.MouseEnter += new System.EventHandler(this.StartButton_MouseEnter);
            this.MouseLeave += new System.EventHandler(this.StartButton_MouseLeave);
            this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.StartButton_MouseMove);
        }

        public Image Icon
        {
            get { return _icon; }
            set
            {
                // No Invalidate here, so the new image appears at the next repaint.
                _icon = value;
            }
        }
        
        private void StartButton_MouseMove(object sender, MouseEventArgs e)
        {
            this.Invalidate();
        }

        private void StartButton_MouseLeave(object sender, EventArgs e)
        {
            this.Invalidate();
        }

        private void StartButton_MouseEnter(object sender, EventArgs e)
        {
            this.Invalidate();
        }


        protected override void OnResize(EventArgs e)
        {
            // Both caches are disposed and nulled so the next OnPaint rebuilds them at the new
            // size; the Invalidate below forces that repaint at once.
            if (bmpCache != null) bmpCache.Dispose();
            bmpCache = null;
            if (bmpCachehighlight != null) bmpCachehighlight.Dispose();
            bmpCachehighlight = null;
            base.OnResize(e);
            this.Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // The caption is the control's Text measured with its Font, so both properties shape
            // the layout.
            String s = this.Text;
            SizeF strSize = (s == null) ? SizeF.Empty : e.Graphics.MeasureString(s, this.Font);
            // Button area above the caption. Height 120 with a 20-pixel caption gives
            // 0,0,Width,100, and the icon is centred in this area rather than in the whole
            // control.
            var newrect = new Rectangle(0, 0, this.Width, (int)(this.Height - strSize.Height));
            using (var path = DrawingUtils.CreateButtonPath(newrect, Theme.ButtonCornerRadius, Theme.circular))
            {
                Point p = this.PointToClient(Control.MousePosition);
                MouseButtons b = Control.MouseButtons;
                // True only when the cursor's 1-by-1 rectangle overlaps the client area, so x from
                // 0 to Width-1 counts as inside.
                bool flgin = (new Rectangle(0, 0, Width, Height)).IntersectsWith(new Rectangle(p, new Size(1, 1)));

                Brush brush;

                try
                {
                    if (this.bmpCache == null)
                    {                      

                        // Full-size bitmaps, so DrawImageUnscaled at 0,0 lines them up with the
                        // path.
                        bmpCache = new Bitmap(Width, Height);
                        using (Graphics g = Graphics.FromImage(bmpCache))
                        {
                            DrawingUtils.Drawbck(g, half_trans_grey, threequarterstransblack, path);
                        }                                          
                        bmpCachehighlight = new Bitmap(Width, Height);
                        using (Graphics g = Graphics.FromImage(bmpCachehighlight))
                        {
                            DrawingUtils.Drawbck(g, transdarkgrey, threequarterstransblack, path);
                        }

                    }
                }
                catch (Exception eoe)
                {
                    Log.LogMessage("Exam.client.roundbutton", LogLevel.L_ERROR, "NavigationButton: Exception OnPaint() {0}", eoe.ToString());
                }

                brush = new SolidBrush(Theme.NavigationButtonColourNoHightlight);
                try
                {
                    // Disabled buttons get a white fill with the normal bitmap, whatever the hover
                    // state. Enabled buttons get the highlight colour and hover bitmap when the
                    // cursor is over them, otherwise the no-highlight colour set just above.
                    if (this.Enabled)
                    {
                        if (flgin)
                        {
                            brush = new SolidBrush(Theme.NavigationButtonColourHighlight);
                            e.Graphics.FillPath(brush, path);
                            e.Graphics.DrawImageUnscaled(bmpCachehighlight, 0, 0);
                        }
                        else
                        {
                            e.Graphics.FillPath(brush, path);
                            e.Graphics.DrawImageUnscaled(bmpCache, 0, 0);
                        }
                    }
                    else
                    {
                        brush = Brushes.White;
                        e.Graphics.FillPath(brush, path);
                        e.Graphics.DrawImageUnscaled(bmpCache, 0, 0);
                    }
                    // The icon is drawn after the bitmap so it stays on top. With Width 100, an
                    // area height of 100 and a 32-by-32 image, it lands at 34,34.
                    if (_icon != null)
                    {
                        e.Graphics.DrawImage(_icon, this.Width / 2 - _icon.Width / 2, newrect.Height / 2 - _icon.Height / 2);
                    }
                }
                catch (Exception e1)
                {
                    // Drawing errors are logged and the caption below is still drawn.
                    Log.LogMessage("exam.client.roundbutton", LogLevel.L_ERROR, "NavigationButton: Exception OnPaint() {0}", e1.ToString());
                }
                brush = null;
            }
            if (s != null)
            {
                // Centred in the strip below the path: x is Width/2 minus half the measured width,
                // and y is Height minus the caption height.
                using (Brush brush = new SolidBrush(Theme.ForeColour))
                {
                    e.Graphics.DrawString(s, this.Font, brush, new PointF(this.Width / 2 - strSize.Width / 2, this.Height - strSize.Height));

                }
            }
        }


        #region Component Designer generated code
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.SuspendLayout();
            // 
            // NavigationButton
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.ClientSize = new System.Drawing.Size(625, 396);
            this.Name = "NavigationButton";
            this.ResumeLayout(false);

        }

        #endregion
    }
}
