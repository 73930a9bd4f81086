/*
 * Draws a navigation button whose icon and caption depend on its ButtonFunction value, and gives
 * it separate normal, hover and disabled looks. Painting has two stages. The first OnPaint after
 * construction or resize renders two bitmaps, normal and hover, that hold the background and icon.
 * Every paint then fills the button path in a state colour, overlays the matching bitmap and
 * writes the enum name below it as the caption. Mouse enter, move and leave only invalidate, so
 * OnPaint recomputes the hover state from the live cursor position.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using examdata;
using examlib.Usercontrols;
using utils;

namespace examlib
{
    /// <summary>
    /// Round navigation button with an icon and a caption.
    /// </summary>
    public class NavigationButton : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Selects the icon. Its ToString name is also the caption drawn under the button, so
        /// renaming a member changes the visible text.
        /// </summary>
        public enum ButtonType { None, Begin, Prev, Next, Finish, Video, File, Audio }
        private ButtonType _btnFunction;
        /// <summary>
        /// Normal-state bitmap holding the background and icon, built lazily by OnPaint. A null
        /// value here is the signal that both caches must be rebuilt.
        /// </summary>
        private Bitmap bmpCache;
        /// <summary>
        /// Hover-state counterpart, rebuilt together with bmpCache so the two always share size and
        /// icon.
        /// </summary>
        private Bitmap bmpCachehighlight;
        /// <summary>
        /// Alpha 0 with grey RGB. It is the first colour passed to DrawingUtils.Drawbck for the
        /// normal cache; transdarkgrey takes that role for the hover cache.
        /// </summary>
        private Color half_trans_grey = Color.FromArgb(0, 128, 128, 128);
        private Color threequarterstransblack = Color.FromArgb(192, Color.Black);
        private Color transdarkgrey = Color.FromArgb(0, 64, 64, 64);
        private Color halftranslightgrey = Color.FromArgb(128, 192, 192, 192);
        private Color halftransdarkgrey = Color.FromArgb(128, 64, 64, 64);
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Caption font. The measured caption height is subtracted from Height to size the button
        /// path, so a larger font shrinks the round part.
        /// </summary>
        private Font fnt = new Font(FontFamily.GenericSansSerif, 14);

        public NavigationButton()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

		    // Paints into an off-screen buffer first, which avoids flicker from the frequent
		    // Invalidate calls on mouse movement.
		    this.DoubleBuffered = true;
            // Reading Handle forces the window handle to be created now; the returned value is not
            // used.
            IntPtr handle = base.Handle;

            // All three handlers only invalidate. The hover decision is made in OnPaint from
            // Control.MousePosition, not from the event arguments.
            this.MouseEnter += new System.EventHandler(this.StartButton_MouseEnter);
            this.MouseLeave += new System.EventHandler(this.StartButton_MouseLeave);
            this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.StartButton_MouseMove);
        }

        public ButtonType ButtonFunction
        {
            get { return this._btnFunction; }
            // Only stores the value: no repaint is requested and the cached bitmaps are kept. An
            // icon already cached stays until OnResize clears bmpCache, while the caption follows
            // the new value on the next paint.
            set { this._btnFunction = value; }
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
            // Dropping the reference makes the next OnPaint rebuild both bitmaps at the current
            // Width and Height.
            bmpCache = null;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // The caption is the enum member name, for example Next. Enum ToString does not return
            // null, so the null checks below act only as guards.
            String s = ButtonFunction.ToString();
            SizeF strSize = (s == null) ? SizeF.Empty : e.Graphics.MeasureString(s, this.fnt);
            // The path gets the space above the caption. With Width 100, Height 120 and a caption
            // 22 pixels tall, the rectangle is 0,0,100,98 and the caption later starts at y 98.
            using (var path = DrawingUtils.CreateButtonPath(new Rectangle(0, 0, this.Width, (int)(this.Height - strSize.Height)), Theme.ButtonCornerRadius, Theme.circular))
            {
                Point p = this.PointToClient(Control.MousePosition);
                MouseButtons b = Control.MouseButtons;
                // A 1-by-1 rectangle at the cursor intersects the client area only when the cursor
                // is inside it. With Width 100, x 0 and x 99 count as inside but x 100 does not.
                bool flgin = (new Rectangle(0, 0, Width, Height)).IntersectsWith(new Rectangle(p, new Size(1, 1)));

                Brush brush;

                try
                {
                    // Both bitmaps are built together here and reused by every later paint until
                    // OnResize nulls bmpCache.
                    if (this.bmpCache == null)
                    {
                        DrawingUtils.IconType btntype = DrawingUtils.IconType.None;
                        // Maps button roles onto icon shapes. Begin and Prev share the
                        // left-pointing arrow; Begin is told apart later by an extra bar.
                        switch (ButtonFunction)
                        {
                            case ButtonType.None:
                                btntype = DrawingUtils.IconType.None;
                                break;
                            case ButtonType.Begin:
                                btntype = DrawingUtils.IconType.PointLEFT;
                                break;
                            case ButtonType.Finish:
                                btntype = DrawingUtils.IconType.Tick;
                                break;
                            case ButtonType.Next:
                                btntype = DrawingUtils.IconType.PointRIGHT;
                                break;
                            case ButtonType.Prev:
                                btntype = DrawingUtils.IconType.PointLEFT;
                                break;
                            case ButtonType.Video:
                                btntype = DrawingUtils.IconType.Video;
                                break;
                            case ButtonType.Audio:
                                btntype = DrawingUtils.IconType.Audio;
                                break;
                            case ButtonType.File:
                                btntype = DrawingUtils.IconType.File;
                                break;
                        }

                        // Sized to the whole control, caption strip included, so it can be drawn
                        // unscaled at 0,0 and line up with the path.
                        bmpCache = new Bitmap(Width, Height);
                        using (Graphics g = Graphics.FromImage(bmpCache))
                        {
                            // The background goes in first so the icon is painted over it.
                            DrawingUtils.Drawbck(g, half_trans_grey, threequarterstransblack, path);                            
                            switch (btntype)
                            {
                                case DrawingUtils.IconType.None:
                                    break;
                                case DrawingUtils.IconType.Tick:
                                case DrawingUtils.IconType.Video:
                                case DrawingUtils.IconType.Audio:
                                case DrawingUtils.IconType.File:
                                    {
                                        // Tick, Video, Audio and File icons are filled as solid
                                        // shapes: yellow here, black in the hover bitmap. Their
                                        // rectangle uses Width and the path height for both origin
                                        // and size.
                                        using (GraphicsPath p0 = DrawingUtils.getPathForIcon(btntype, new Rectangle(Width, (int)(Height - strSize.Height), Width, (int)(Height - strSize.Height))))
                                        {
                                            g.FillPath(Brushes.Yellow, p0);
                                        }
                                        break;
                                    }
                                default:
                                    {

                                        // Arrow icons sit in the middle third of the area above
                                        // the caption. With Width 90, Height 120 and a caption 21
                                        // pixels tall, the rectangle is 30,33,30,33.
                                        using (GraphicsPath p1 = DrawingUtils.getPathForIcon(btntype, new Rectangle(Width / 3, (int)(Height - strSize.Height) / 3, Width / 3, (Height - (int)strSize.Height) / 3)))
                                        {
                                            using (PathGradientBrush pgb = new PathGradientBrush(p1))
                                            {
                                                pgb.CenterColor = halftranslightgrey;
                                                Color[] colors = { halftransdarkgrey };
                                                pgb.SurroundColors = colors;

                                                using (var b1 = new SolidBrush(Theme.NavigationBrush))
                                                {
                                                    g.FillPath(b1, p1);
                                                }
                                                using (var pen = new Pen(Color.Black, 2))
                                                {
                                                    g.DrawPath(pen, p1);
                                                }
                                            }
                                        }
                                        // Begin adds a 2-pixel vertical bar at x Width/3 spanning
                                        // the middle third of the path height. For a path height
                                        // of 99 it runs from y 33 to y 66.
                                        if (ButtonFunction == ButtonType.Begin)
                                            using (var pen = new Pen(Color.Black, 2))
                                            {
                                                g.DrawLine(pen, Width / 3, (int)(Height - strSize.Height) / 3, Width / 3, 2 * (int)(Height - strSize.Height) / 3);
                                            }
                                        break;
                                    }
                            }

                            
                        }

                        // The hover bitmap repeats the same icon steps. Only the first Drawbck
                        // colour (transdarkgrey) and the solid-icon fill (black) differ, so a
                        // change to one branch usually belongs in both.
                        bmpCachehighlight = new Bitmap(Width, Height);
                        using (Graphics g = Graphics.FromImage(bmpCachehighlight))
                        {
                            DrawingUtils.Drawbck(g, transdarkgrey, threequarterstransblack, path);                            
                            switch (btntype)
                            {
                                case DrawingUtils.IconType.None:
                                    break;
                                case DrawingUtils.IconType.Tick:
                                case DrawingUtils.IconType.Video:
                                case DrawingUtils.IconType.Audio:
                                case DrawingUtils.IconType.File:
                                    {
                                        using (GraphicsPath p0 = DrawingUtils.getPathForIcon(btntype, new Rectangle(Width, (int)(Height - strSize.Height), Width, (int)(Height - strSize.Height))))
                                        {
                                            g.FillPath(Brushes.Black, p0);

                                        }
                                        break;
                                    }
                                default:
                                    {
                                        using (GraphicsPath p1 = DrawingUtils.getPathForIcon(btntype, new Rectangle(Width / 3, (int)(Height - strSize.Height) / 3, Width / 3, (int)(Height - strSize.Height) / 3)))
                                        {
                                            using (PathGradientBrush pgb = new PathGradientBrush(p1))
                                            {
                                                pgb.CenterColor = halftranslightgrey;
                                                Color[] colors = { halftransdarkgrey };
                                                pgb.SurroundColors = colors;

                                                using (var b1 = new SolidBrush(Theme.NavigationBrush))
                                                {
                                                    g.FillPath(b1, p1);
                                                }
                                                using (var pen = new Pen(Color.Black, 2))
                                                {
                                                    g.DrawPath(pen, p1);
                                                }
                                            }
                                        }

                                        if (ButtonFunction == ButtonType.Begin)
                                            using (var pen = new Pen(Color.Black, 2))
                                            {
                                                g.DrawLine(pen, Width / 3, (int)(Height - strSize.Height) / 3, Width / 3, 2 * (int)(Height - strSize.Height) / 3);
                                            }
                                        break;
                                    }
                            }


                        }
                    }
                }
                catch (Exception eoe)
                {
                    // Errors while building the caches are logged and painting continues; the
                    // drawing stage below has its own handler.
                    Log.LogMessage("exam.client.navbutton", LogLevel.L_ERROR, "NavigationButton: Exception OnPaint() {0}", eoe.ToString());
                }

                // Default fill for an enabled, non-hovered button; Finish replaces it with the
                // exit colours.
                brush = new SolidBrush(Theme.NavigationButtonColourNoHightlight);
                try
                {
                    // Disabled buttons ignore hover and get a white fill with the normal bitmap.
                    // Enabled buttons pick fill and bitmap by flgin, and Finish uses the exit
                    // colour pair instead of the navigation pair.
                    if (this.Enabled)
                    {
                        if (flgin)
                        {
                            if (ButtonFunction == ButtonType.Finish)
                            {
                                brush = new SolidBrush(Theme.ExitButtonColorHighlight);
                            }
                            else
                            {
                                brush = new SolidBrush(Theme.NavigationButtonColourHighlight);
                            }
                            // Order matters here: the fill goes under the cached bitmap, and the
                            // bitmap is drawn unscaled so its pixels line up with the path.
                            e.Graphics.FillPath(brush, path);
                            e.Graphics.DrawImageUnscaled(bmpCachehighlight, 0, 0);
                        }
                        else
                        {
                            if (ButtonFunction == ButtonType.Finish)
                            {
                                brush = new SolidBrush(Theme.ExitButtonColorNoHighlight);
                            }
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
                }
                catch (Exception e1)
                {
                    // An exception while drawing, for example from a cache left unbuilt by a
                    // failure above, is logged, and the caption is still drawn afterwards.
                    Log.LogMessage("Exam.client.navbutton", LogLevel.L_ERROR, "NavigationButton: Exception OnPaint() {0}", e1.ToString());
                }
                brush = null;
            }
            // The caption is drawn after the path block, centred horizontally in the strip below
            // the path. With Width 100 and a caption 60 pixels wide it starts at x 20.
            if (s != null)
            {
                using (Brush brush = new SolidBrush(Theme.ForeColour))
                {
                    e.Graphics.DrawString(s, fnt, brush, new PointF(this.Width / 2 - strSize.Width / 2, this.Height - strSize.Height));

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
