/*
 * Draws a round start button with a right-pointing arrow and no caption, using the whole control
 * as the button path. The first OnPaint after construction or resize renders two bitmaps, normal
 * and hover, each holding the background and arrow. Every paint then fills the path with the hover
 * or no-hover theme colour and overlays the matching bitmap. Mouse enter, move and leave only
 * invalidate, so the hover test in OnPaint runs against the current cursor position.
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
    /// Summary description for StartButton.
    /// </summary>
    public class StartButton : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Built together while bmpCache is null and disposed by OnResize.
        /// </summary>
        private Bitmap bmpCache;
        private Bitmap bmpCachehighlight;
        /// <summary>
        /// Alpha 0. It is the first Drawbck colour for both caches here, so the two backgrounds
        /// match and only the arrow differs.
        /// </summary>
        private Color half_trans_grey = Color.FromArgb(0, 128, 128, 128);
        private Color threequarterstransblack = Color.FromArgb(192, Color.Black);
        private Color transdarkgrey = Color.FromArgb(0, 64, 64, 64);
        private Color halftranslightgrey = Color.FromArgb(128, 192, 192, 192);
        private Color halftransdarkgrey = Color.FromArgb(128, 64, 64, 64);
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;

       public StartButton()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

		    this.DoubleBuffered = true;

            this.MouseEnter += new System.EventHandler(this.StartButton_MouseEnter);
            this.MouseLeave += new System.EventHandler(this.StartButton_MouseLeave);
            this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.StartButton_MouseMove);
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


        /// <summary>
        /// Disposes and clears both caches so the next paint rebuilds them for the new size.
        /// </summary>
        protected override void OnResize(EventArgs e)
        {			
            if (bmpCache != null) bmpCache.Dispose();
            bmpCache = null;
            if (bmpCachehighlight != null) bmpCachehighlight.Dispose();
            bmpCachehighlight = null;
            base.OnResize(e);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // The path spans the whole client area, since no caption strip is reserved.
            using (var path = DrawingUtils.CreateButtonPath(new Rectangle(0, 0, this.Width, this.Height), Theme.ButtonCornerRadius, Theme.circular))
            {

                // Cache building sits outside the try block below, so an exception here leaves
                // OnPaint instead of being logged.
                if (this.bmpCache == null)
                {
                    
                    bmpCache = new Bitmap(Width, Height);
                    using (Graphics g = Graphics.FromImage(bmpCache))
                    {
                        DrawingUtils.Drawbck(g, half_trans_grey, threequarterstransblack, path);

                        // The arrow takes the middle third in each direction. At the designer size
                        // of 258 by 251 the rectangle is 86,83,86,83.
                        using (var graphicsPath = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointRIGHT, new Rectangle(Width / 3, Height / 3, Width / 3, Height / 3)))
                        {
                            // Radial fill from white at the centre to grey at the rim. Here the
                            // rim alpha is 64, so the arrow's outer part is mostly see-through in
                            // the normal state.
                            using (var pgb = new PathGradientBrush(graphicsPath))

                            {
                                pgb.CenterColor = Color.White;
                                Color[] colors = { Color.FromArgb(64, 80, 80, 80) };
                                pgb.SurroundColors = colors;

                                g.FillPath(pgb, graphicsPath);
                                using (var pen = new Pen(Color.Black, 2))
                                {
                                    g.DrawPath(pen, graphicsPath);
                                }
                            }
                        }
                    }
                    bmpCachehighlight = new Bitmap(Width, Height);
                    using (Graphics g = Graphics.FromImage(bmpCachehighlight))
                    {
                        DrawingUtils.Drawbck(g, half_trans_grey, threequarterstransblack, path);

                        using (var graphicsPath = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointRIGHT, new Rectangle(Width / 3, Height / 3, Width / 3, Height / 3)))
                        {
                            using (var pgb = new PathGradientBrush(graphicsPath))

                            {
                                pgb.CenterColor = Color.White;
                                // A rim alpha of 255 instead of 64 makes the hover arrow's edge
                                // solid grey; this is the only difference between the two caches.
                                Color[] colors = { Color.FromArgb(255, 80, 80, 80) };
                                pgb.SurroundColors = colors;

                                g.FillPath(pgb, graphicsPath);
                                using (var pen = new Pen(Color.Black, 2))
                                {
                                    g.DrawPath(pen, graphicsPath);
                                }
                            }
                        }
                    }
                
                }
                bool flgin = false;
                Point p = this.PointToClient(Control.MousePosition);
                // Strict bounds: with Width 258, x 0 and x 258 both count as outside and only 1
                // through 257 inside; the same holds for y.
                if ((p.X > 0) && (p.X < this.Width) && (p.Y > 0) && (p.Y < this.Height))
                {
                    flgin = true;
                }
                try
                {
                    if (flgin)
                    {
                        // Theme fill first, then the cached bitmap on top, drawn unscaled so it
                        // matches the path.
                        using (var brush = new SolidBrush(Theme.NavigationButtonColourHighlight))
                        {
                            e.Graphics.FillPath(brush, path);
                            e.Graphics.DrawImageUnscaled(bmpCachehighlight, 0, 0);
                        }
                    }
                    else
                    {
                        using (var brush = new SolidBrush(Theme.NavigationButtonColourNoHightlight))
                        {
                            e.Graphics.FillPath(brush, path);
                            e.Graphics.DrawImageUnscaled(bmpCache, 0, 0);
                        }
                    }
                }
                catch (Exception eoe)
                {
                    Log.LogMessage("Exam.client.startbutton",LogLevel.L_ERROR, "StartButton: Exception OnPaint() {0}", eoe.ToString());
                }
            }
        }
        /// <summary>
        /// Fills the ellipse inscribed in rect with a radial gradient from colForegrnd at the
        /// centre to colBackgrnd at the rim.
        /// </summary>
        private void Drawbck(Graphics g, Color colForegrnd, Color colBackgrnd, Rectangle rect)
        {
            using (GraphicsPath p0 = new GraphicsPath())
            {
                p0.AddEllipse(rect);
                using (PathGradientBrush pgb = new PathGradientBrush(p0))
                {
                    pgb.CenterColor = colForegrnd;
                    Color[] colors = { colBackgrnd };
                    pgb.SurroundColors = colors;

                    g.FillEllipse(pgb, rect);
                }
            }
        }

        #region Component Designer generated code
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // The container's components are released only on explicit disposal, not on the
            // finalizer path.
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
            this.SuspendLayout();
            // 
            // StartButton
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.Name = "StartButton";
            this.Size = new System.Drawing.Size(258, 251);
            this.ResumeLayout(false);

        }



        #endregion
    }
}
