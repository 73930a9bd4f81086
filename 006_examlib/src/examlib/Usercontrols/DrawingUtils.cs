/*
 * Static helpers for the exam client's WinForms UI. They build option buttons and set their
 * images, lay out and size answer items, and build GraphicsPath shapes for icons, rounded buttons
 * and outlined text. They also fill gradient backgrounds, format time spans, and run the open/save
 * dialogs for attachments. The *Threaded image methods take one packed object array, so they can
 * run off the UI thread: they load an image from the store's file store by id, then marshal the
 * control update back through BeginInvoke. Layout helpers change ItemLocation sizes and positions
 * in place, so CorrectSizes should run before CorrectItemLocations.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using DevComponents.DotNetBar;
using examdata;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using ClientExam;
using LanviRo;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using utils;
using System.Drawing.Text;
using stores;



namespace examlib.Usercontrols
{
    public class DrawingUtils
    {
        #region determine constant selection colors

        /// <summary>
        /// Signature matching SetDisplayImage, so BeginInvoke can re-enter that method on the
        /// control's UI thread.
        /// </summary>
        private delegate void delSetDisplayImage(System.Windows.Forms.Control btn, Image im);
        /// <summary>
        /// Signature matching SetPanelImage, used the same way for the ButtonX path.
        /// </summary>
        private delegate void delSetPanelImage(System.Windows.Forms.Control btn, Image im);

        /// <summary>
        /// Palette read once into a static field and shared by every caller of getSelectionColors
        /// and the color-index DrawRectangle overload.
        /// </summary>
        static Color[] _selectionColors = StaticValues.HotspotColors;

        /// <summary>
        /// Maps any index onto the palette by wrapping, so callers can number selections past the
        /// palette length.
        /// </summary>
        public static Color getSelectionColors(int val)
        {
            // Wrap-around example: with a 5-color palette, val 7 gives index 2 and val 5 gives
            // index 0.
            val = val % _selectionColors.Length;
            return _selectionColors [val];
        }

        #endregion

        /// <summary>
        /// Builds a CheckBox that looks and toggles like a button, with text placed before an image
        /// and the back color given by the caller.
        /// </summary>
        internal static CheckBox createChkButton(Color backColor)
        {
            CheckBox sender = new CheckBox();
            sender.Appearance = Appearance.Button;
            sender.BackgroundImageLayout = ImageLayout.Center;
            sender.CheckAlign = ContentAlignment.MiddleRight;
            sender.ImageAlign = ContentAlignment.MiddleRight;
            sender.TextAlign = ContentAlignment.MiddleCenter;
            sender.TextImageRelation = TextImageRelation.TextBeforeImage;
            sender.BackColor = backColor;
            return sender;

        }

        /// <summary>
        /// Builds a ButtonX with centered text and the BlueOrb color table; SetPanelImage later
        /// fills its image or its "Add Image" prompt.
        /// </summary>
        internal static ButtonX createPanelButton(Color backColor)
        {
            ButtonX sender = new ButtonX();
            sender.BackgroundImageLayout = ImageLayout.Center;
            sender.ColorTable = eButtonColor.BlueOrb;

            sender.TextAlignment = eButtonTextAlignment.Center;
            sender.BackColor = backColor;

            return sender;
        }

        #region image utilities

        /// <summary>
        /// Thread entry point taking one object so it fits a parameterized thread start; the array
        /// must hold [uint file id, Control, IExamMassStore] in that order.
        /// </summary>
        public static void SetPanelImageThreaded(object oParams)
        {
            object[] param = (object[])oParams;
            uint id = (uint)param[0];
            Control sender = (Control)param[1];
            IExamMassStore _store = (IExamMassStore)param[2];
            Image im = null;

            // uint.MaxValue marks "no image", so the store is not queried and the button falls
            // back to its prompt text.
            if (id != uint.MaxValue)
            {
                AttachmentItem attach = _store.getFileStore().getFileByID(id);
                if (attach != null)
                {

                    im = attach.getImageObject();
                 }
            }
            // Called on the worker thread; SetPanelImage forwards itself to the UI thread when
            // needed.
            SetPanelImage(sender, im);

        }

        /// <summary>
        /// Applies an image to a ButtonX on the UI thread; controls of any other type are left
        /// unchanged.
        /// </summary>
        private static void SetPanelImage(Control sender, Image im)
        {
            // Off the UI thread, queue the same call asynchronously through BeginInvoke and
            // return; the re-entered call then sees InvokeRequired false and does the work.
            if (sender.InvokeRequired)
            {
                sender.BeginInvoke(new delSetPanelImage(SetPanelImage), new object[] { sender, im });
                return;
            }
            if (sender is ButtonX)
            {
                ButtonX btn = (ButtonX)sender;
                // No image: clear the picture and show the translated "Add Image" prompt instead.
                if (im == null)
                {
                    btn.Image = null;
                    btn.Text = ClientShell.getLanguagePhrase("Add Image");
                }
                else
                {
                    btn.Text = "";
                    btn.Image = im;
                    // Zero-sized buttons skip scaling, since there is no target size yet.
                    if (btn.Size.Width > 0 && btn.Size.Height > 0)
                    {
                        if (btn.Size.Width < im.Size.Width ||
                            btn.Size.Height < im.Size.Height)
                        {
                            // An oversized image is stretched to exactly the button size without
                            // keeping its aspect ratio; a 400x200 image on a 100x100 button
                            // becomes 100x100.
                            btn.Image = new System.Drawing.Bitmap(im, btn.Size);
                        }
                    }
                }
                // Forces a repaint so the new image or text appears at once.
                btn.Invalidate();
            }
        }

        /// <summary>
        /// Same packed-array contract as SetPanelImage Threaded ([uint id, Control,
        /// IExamMassStore]), but aimed at CheckBox backgrounds; a missing file yields a null image
        /// through the null-conditional.
        /// </summary>
        public static void SetDisplayImageThreaded(object oParams)
        {
            object[] param = (object[])oParams;
            uint id = (uint)param[0];
            System.Windows.Forms.Control sender = (System.Windows.Forms.Control)param[1];
            IExamMassStore _store = (IExamMassStore)param[2];
            Image im = null;

            if (id != uint.MaxValue)
            {
                im = _store.getFileStore().getFileByID(id)?.getImageObject();
            }
            SetDisplayImage(sender, im);
        }

        /// <summary>
        /// Sets a CheckBox background image on the UI thread; controls that are not CheckBoxes are
        /// ignored.
        /// </summary>
        private static void SetDisplayImage(System.Windows.Forms.Control sender, Image im)
        {
            if (sender.InvokeRequired)
            {
                sender.BeginInvoke(new delSetDisplayImage(SetDisplayImage), new object[] { sender, im });
                return;
            }
            if (sender is CheckBox)
            {
                CheckBox btn = (CheckBox)sender;
                if (im == null)
                {
                    btn.BackgroundImage = null;
                }
                else
                {
                    // Layout is reset to Center every time, so a caller-changed layout does not
                    // survive an image update.
                    btn.BackgroundImageLayout = ImageLayout.Center;
                    btn.BackgroundImage = im;
                    if (btn.Size.Width > 0 && btn.Size.Height > 0)
                    {
                        // Only images larger than the box are reduced, through the
                        // aspect-preserving helper; smaller images stay at native size, centered.
                        if (btn.Size.Width < im.Size.Width ||
                            btn.Size.Height < im.Size.Height)
                            btn.BackgroundImage = LanviRo.clsUtils.scaleImageDownWtAspectRatio(im, btn.Size);
                    }
                }
                btn.Invalidate();
            }
        }

        /// <summary>
        /// Array layout here is [uint id, PictureBox, IExamMassStore, string caption, Font]; the id
        /// is looked up directly, and a missing file gives a null image, so only text is drawn.
        /// </summary>
        public static void SetPicBoxImageThreaded(object oParams)
        {
            object[] param = (object[])oParams;
            uint id = (uint)param[0];
            PictureBox sender = (PictureBox)param[1];
            IExamMassStore _store = (IExamMassStore)param[2];
            Image im = _store.getFileStore().getFileByID(id)?.getImageObject();
            string text = (string)param[3];
            Font ft = (Font)param[4];
            UpdatePicBox(sender, im, text, ft);

        }

        private delegate void delUpdatePicBox(PictureBox pic, Image im, string text, Font ft);

        /// <summary>
        /// Composes a fresh bitmap of the PictureBox's current size with the scaled image at the
        /// top-left and the caption drawn over it, then assigns it as pic.Image.
        /// </summary>
        private static void UpdatePicBox(PictureBox pic, Image im, string text, Font ft)
        {
            if (pic.InvokeRequired)
            {
                pic.BeginInvoke(new delUpdatePicBox(UpdatePicBox), new object[] { pic, im, text, ft });
                return;
            }

            // The canvas is sized from the box at the moment of the call, so a later resize needs
            // another call to redraw.
            Bitmap tmpImage = new Bitmap(pic.Width, pic.Height);
            using (Graphics g = Graphics.FromImage(tmpImage))
            {
                if (im != null)
                    g.DrawImageUnscaled(LanviRo.clsUtils.scaleImageDownWtAspectRatio(im, pic.Size), 0, 0);
                // The caption is drawn after the image so it sits on top, wrapping inside the full
                // box rectangle in dark blue.
                g.DrawString(text, ft, Brushes.DarkBlue, new Rectangle(0, 0, pic.Width, pic.Height));
            }
            pic.Image = tmpImage;
        }

        #endregion

        #region drawing extensions

        /// <summary>
        /// Outlines r in the palette color for the given index, with the same wrap-around as
        /// getSelectionColors.
        /// </summary>
        public static void DrawRectangle(int iColorIndex, Graphics g, Rectangle r)
        {
            using (Pen p = new Pen(getSelectionColors(iColorIndex)))
            {
                g.DrawRectangle(p, r);
            }
        }

        public static void DrawRectangle(Color col, Graphics g, Rectangle r)
        {
            using (Pen p = new Pen(col))
            {
                g.DrawRectangle(p, r);
            }
        }

        /// <summary>
        /// Joins elements with commas using each one's ToString; {1,2,3} gives "1,2,3" and an empty
        /// array gives "".
        /// </summary>
        public static string ArrayToString<T>(T[] points)
        {
            StringBuilder sb = new StringBuilder();
            foreach (T pt in points)
            {
                if (sb.Length > 0)
                {
                    sb.Append(',');
                }
                sb.Append(pt);
            }
            return sb.ToString();
        }

        public static Region CreateRoundedRectangle(Rectangle Bounds, int CornerRadius)
        {
            return new Region(CreateRoundedRectanglePath(Bounds, CornerRadius));
        }

        /// <summary>
        /// CornerRadius is used as the width and height of each arc's bounding square, so it acts
        /// as the corner diameter: 10 yields corners of radius 5. Arcs run clockwise from the
        /// top-left at 180°, and CloseAllFigures joins them with the straight edges.
        /// </summary>
        public static GraphicsPath CreateRoundedRectanglePath(Rectangle Bounds, int CornerRadius)
        {
            GraphicsPath p = new GraphicsPath();
            p.AddArc(Bounds.X, Bounds.Y,
                CornerRadius, CornerRadius,
                180, 90);

            p.AddArc(Bounds.X + Bounds.Width - CornerRadius, Bounds.Y,
                CornerRadius, CornerRadius,
                270, 90);

            p.AddArc(Bounds.X + Bounds.Width - CornerRadius,
                Bounds.Y + Bounds.Height - CornerRadius,
                CornerRadius, CornerRadius,
                0, 90);

            p.AddArc(Bounds.X, Bounds.Y + Bounds.Height - CornerRadius,
                CornerRadius, CornerRadius,
                90, 90);

            p.CloseAllFigures();
            return p;
        }
			

        /// <summary>
        /// Gives an ellipse inscribed in Bounds when bCircular is set, otherwise the rounded
        /// rectangle.
        /// </summary>
        public static GraphicsPath CreateButtonPath(Rectangle Bounds, int CornerRadius, bool bCircular)
        {
            GraphicsPath p = new GraphicsPath();
            if (bCircular)
            {
                p.AddEllipse(Bounds);
            }
            else
            {
                // The empty path created above is replaced rather than added to.
                p = CreateRoundedRectanglePath(Bounds, CornerRadius);
            }
            return p;
        }

        /// <summary>
        /// Inverts each RGB channel and keeps alpha; (A255, 10, 200, 0) becomes (A255, 245, 55,
        /// 255).
        /// </summary>
        public static Color GetInverseColor(Color col)
        {
            return Color.FromArgb(col.A, 255 - col.R, 255 - col.G, 255 - col.B);
        }
			
        /// <summary>
        /// Clamps negative coordinates to 0, but only when the control has a parent; unparented
        /// controls get p back unchanged. There is no upper clamp.
        /// </summary>
        public static Point ValidateLocation(Point p, Control sender)
        {
            if (sender.Parent != null)
            {
                if (p.X < 0)
                {
                    p.X = 0;
                }
                if (p.Y < 0)
                {
                    p.Y = 0;
                }
            }
            return p;
        }

        /// <summary>
        /// Returns true at the first item in toCheckList that overlaps rectToCheck. Items are
        /// skipped by comparing rectangles by value, so any item with exactly the same location and
        /// size as itemToIgnore is ignored as well.
        /// </summary>
        public static bool CheckForAnyIntersection(
            Rectangle rectToCheck, ItemLocation itemToIgnore, List<ItemLocation> toCheckList)
        {
            bool ret = false;
            foreach (ItemLocation itm in toCheckList)
            {
                Rectangle rectItems = new Rectangle(itm.Location, itm.Size);
                if (!rectItems.Equals(new Rectangle(itemToIgnore.Location, itemToIgnore.Size)))
                {
                    if (rectToCheck.IntersectsWith(rectItems))
                    {
                        ret = true;
                        break;
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Moves item, in place, until it overlaps no other entry in interList, within a container
        /// of size MaxSize. Each overlap first tries placing it just below the item it hits, then
        /// at the top of the column just right of that item. Otherwise it parks the item at (0,
        /// MaxSize.Height).
        /// </summary>
        public static void CorrectItemLocations(ItemLocation item, List<ItemLocation> interList, Size MaxSize)
        {
            bool intFound = true;

            // Every successful move restarts the scan, because the new spot may overlap another
            // item; the loop ends when a pass finds no overlap.
            while (intFound)
            {
                intFound = false;

                Rectangle curItemRect = new Rectangle(item.Location, item.Size);
                foreach (examdata.client.examProperties.answers.ItemLocation interItem in interList)
                {
                    // Reference comparison, so the item's own entry in the list is never treated
                    // as an overlap.
                    if (interItem != item)
                    {
                        if (curItemRect.IntersectsWith(
                            new Rectangle(interItem.Location, interItem.Size)))
                        {
                            // Begin by checking what is the new y position after 
                            // correction of the intersection 
                            int newXPos = item.Location.X;
                            int newYPos = interItem.Location.Y + interItem.Size.Height;

                            // See where new item fits in the current line
                            if (newYPos < MaxSize.Height - item.Size.Height)
                            {
                                item.Location = new Point(newXPos, newYPos);
                                intFound = true;
                                break;
                            }

                            // See where new item fits to the right(Y axis)
                            newYPos = 0;
                            newXPos = interItem.Location.X + interItem.Size.Width;
                            if (newXPos < MaxSize.Width - item.Size.Width)
                            {
                                item.Location = new Point(newXPos, newYPos);
                                intFound = true;
                                break;
                            }

                            // Push item to the end of container 
                            item.Location = new Point(0, MaxSize.Height);
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Items in checkList are each measured, then all set to one shared size: the widest width
        /// and the tallest height found, never below ItemMinSize. Items 80x20 and 50x40 both become
        /// 80x40. Storyboard items keep their own measured sizes.
        /// </summary>
        public static void CorrectSizes(List<examdata.client.examProperties.answers.ItemLocation> checkList, List<examdata.client.examProperties.answers.ItemLocation> storyboard, Font ft)
        {
            if (checkList != null)
            {
                //Following code has been added to make the size the same for all items throughout the exam
                Size MaxSize = StaticValues.ItemMinSize;
                foreach (ItemLocation item in checkList)
                {
                    correctMySize(item, ft);
                    if (item.Width > MaxSize.Width)
                    {
                        MaxSize.Width = item.Width;
                    }
                    if (item.Height > MaxSize.Height)
                    {
                        MaxSize.Height = item.Height;
                    }
                }

                foreach (ItemLocation item in checkList)
                {
                    item.Size = MaxSize;
                }

            }
            if (storyboard != null)
            {
                for (int i = 0; i < storyboard.Count; i++)
                {
                    correctMySize(storyboard[i], ft);
                    if (i >= storyboard.Count)
                    {
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Sizes one item from scratch, starting at ItemMinSize. It grows to fit the image plus 2
        /// px per axis, then to fit the measured text. With a 40x40 minimum and a 60x30 image, the
        /// result is 62x40 before the text check.
        /// </summary>
        private static void correctMySize(examdata.client.examProperties.answers.ItemLocation item, Font ft)
        {
            item.Size = StaticValues.ItemMinSize;

            if (item.ImageID != uint.MaxValue)
            {

                // Ceiling rounds a fractional image size up, so the item is never a pixel too
                // small.
                Size imSize = Size.Ceiling(item.getImage().Size);

                int w = item.Width;
                if (imSize.Width > item.Width)
                {
                    w = imSize.Width + 2;
                }
                int h = item.Height;
                if (imSize.Height > item.Height)
                {
                    h = imSize.Height + 2;
                }
                item.Size = new Size(w, h);
            }
            if (!String.IsNullOrEmpty(item.Text))
            {
                // A throwaway Panel supplies a screen Graphics only for measuring text.
                using (Graphics g = (new Panel()).CreateGraphics())
                {
                    // An extra "o" plus 4 px of width and 8 px of height are added to the measured
                    // text, leaving room beyond the bare glyphs; each axis grows only if the
                    // current size is smaller.
                    SizeF sz = g.MeasureString(item.Text + "o", ft);
                    sz.Width += 4;
                    sz.Height += 8;
                    if (item.Width < sz.Width)
                    {
                        item.Size = new Size((int)sz.Width, item.Height);
                    }
                    if (item.Height < sz.Height)
                    {
                        item.Size = new Size(item.Width, (int)sz.Height);
                    }
                }
            }
        }

        #endregion

        #region get graphicspath class

        /// <summary>
        /// Shapes that getPathForIcon can build; None, and any value without a case, yields an
        /// empty path.
        /// </summary>
        public enum IconType
        {
            None,
            PointUP, PointDOWN, PointLEFT, PointRIGHT, Tick,
            Video, Audio, File
        }

        /// <summary>
        /// Hours, minutes and seconds are zero-padded to two digits; 1 day 2 h 3 m 4 s gives "1
        /// days 02:03:04", and 2 h 3 m 4 s gives "02:03:04". Hours stay 0-23 because whole days are
        /// shown separately.
        /// </summary>
        public static string GetFormattedTimeSpanString(TimeSpan sp)
        {
            if (sp.Days > 0)
            {
                return string.Format("{0} days {1}:{2}:{3}", new object[] {sp.Days.ToString(),
                    sp.Hours.ToString("D2"), sp.Minutes.ToString("D2"), sp.Seconds.ToString("D2")});
            }
            return string.Format("{0}:{1}:{2}", new object[] {sp.Hours.ToString("D2"), 
			sp.Minutes.ToString("D2"), sp.Seconds.ToString("D2")});
        }

        /// <summary>
        /// Builds a filled shape scaled to Position. The arrows are triangles spanning the middle
        /// two-thirds along their pointing axis and inset 2 px on the other. The Tick, Video, Audio
        /// and File shapes use a 12- or 16-step grid.
        /// </summary>
        public static GraphicsPath getPathForIcon(IconType dir, Rectangle Position)
        {
            GraphicsPath gp = new GraphicsPath();

            switch (dir)
            {
                case IconType.PointDOWN:
                    {
                        // Down arrow: flat edge at one-sixth of the height, point at five-sixths;
                        // a 24x24 box at the origin gives (2,4), (22,4), (12,20).
                        gp.AddPolygon(new PointF[] {new PointF(Position.Left+2,Position.Top + Position.Height/6),
							new PointF(Position.Left+Position.Width-2,Position.Top + Position.Height/6),
							new PointF(Position.Left+Position.Width/2, Position.Top +  (5 *Position.Height/6))});
                        break;
                    }
                case IconType.PointUP:
                    {
                        gp.AddPolygon(new PointF[] {new PointF(Position.Left+2, Position.Top+ (5 *Position.Height/6)),
							new PointF(Position.Left+Position.Width-2,Position.Top+ (5 *Position.Height/6)),
							new PointF(Position.Left + Position.Width/2,Position.Top + Position.Height/6)});
                        break;
                    }
                case IconType.PointLEFT:
                    {
                        gp.AddPolygon(new PointF[]	{new PointF(Position.Left+ ( 5  * Position.Width/6),Position.Top + 2),
							new PointF(Position.Left+ ( 5  * Position.Width/6),Position.Top + Position.Height - 2),
							new PointF(Position.Left + Position.Width/6,Position.Top + Position.Height/2)});
                        break;
                    }
                case IconType.PointRIGHT:
                    {
                        gp.AddPolygon(new PointF[] {new PointF(Position.Left+ Position.Width/6 ,Position.Top + 2),
							new PointF(Position.Left+ Position.Width/6 ,Position.Top + Position.Height - 2),
							new PointF(Position.Left + (5 * Position.Width/6),Position.Top + Position.Height/2)});
                        break;
                    }
                case IconType.Tick:
                    {
                        // Steps come from integer division before being stored as float, so a 30
                        // px width gives stepX 2, not 2.5.
                        float stepX, stepY;
                        stepY = Position.Height / 12;
                        stepX = Position.Width / 12;

                        // Tick points are not offset by Position.Left or Top, so the shape is
                        // placed relative to the graphics origin.
                        gp.AddPolygon(new PointF[] {new PointF(stepX * 4, stepY * 6),
							new PointF(stepX * 4, stepY * 10),
							new PointF(stepX * 5, stepY * 10),
							new PointF(stepX * 10, stepY * 5),
							new PointF(stepX *9, stepY * 4),
							new PointF(stepX * 5, stepY * 8),
							new PointF(stepX * 5, stepY * 6),
					});
                        break;
                    }
                case IconType.Video:
                    {
                        float stepX, stepY;
                        // Video uses a 16-step grid: five small rectangles in each of two columns
                        // (steps 4 and 15) at rows 3, 6, 9, 12 and 15, plus a play triangle
                        // between them. Like the other grid icons, it is not offset by Position's
                        // location.
                        stepY = Position.Height / 16;
                        stepX = Position.Width / 16;
                        gp.AddRectangle(new RectangleF(stepX * 4, stepY * 3, stepX * 1, stepY + 1));
                        gp.AddRectangle(new RectangleF(stepX * 4, stepY * 6, stepX * 1, stepY + 1));
                        gp.AddRectangle(new RectangleF(stepX * 4, stepY * 9, stepX * 1, stepY + 1));
                        gp.AddRectangle(new RectangleF(stepX * 4, stepY * 12, stepX * 1, stepY + 1));
                        gp.AddRectangle(new RectangleF(stepX * 4, stepY * 15, stepX * 1, stepY + 1));
                        gp.AddRectangle(new RectangleF(stepX * 15, stepY * 3, stepX * 1, stepY + 1));
                        gp.AddRectangle(new RectangleF(stepX * 15, stepY * 6, stepX * 1, stepY + 1));
                        gp.AddRectangle(new RectangleF(stepX * 15, stepY * 9, stepX * 1, stepY + 1));
                        gp.AddRectangle(new RectangleF(stepX * 15, stepY * 12, stepX * 1, stepY + 1));
                        gp.AddRectangle(new RectangleF(stepX * 15, stepY * 15, stepX * 1, stepY + 1));
                        gp.AddPolygon(new PointF[] {new PointF(stepX * 6, stepY * 4),
							new PointF(stepX * 15, stepY * 9),
							new PointF(stepX * 6, stepY * 14)});
                        break;
                    }
                case IconType.Audio:
                    {
                        float stepX, stepY;
                        stepY = Position.Height / 16;
                        stepX = Position.Width / 16;
                        // Audio is a single six-point speaker outline on the 16-step grid.
                        gp.AddPolygon(new PointF[] {new PointF(stepX * 6, stepY * 6),
							new PointF(stepX * 8, stepY * 6),
							new PointF(stepX * 12, stepY * 3),
							new PointF(stepX * 12, stepY * 15),
							new PointF(stepX * 8, stepY * 12),
							new PointF(stepX * 6, stepY * 12)});
                        break;
                    }
                case IconType.File:
                    {
                        float stepX, stepY;
                        stepY = Position.Height / 16;
                        stepX = Position.Width / 16;
                        // File is a six-point outline with a tab notch at its top-left, on the
                        // 16-step grid.
                        gp.AddPolygon(new PointF[] {new PointF(stepX * 3, stepY * 4),
							new PointF(stepX * 6, stepY * 4),
							new PointF(stepX * 8, stepY * 6),
							new PointF(stepX * 16, stepY * 6),
							new PointF(stepX* 16, stepY * 13),
							new PointF(stepX * 3, stepY * 13)});
                        break;
                    }
            }
            return gp;
        }
        #endregion

        #region draw text

        /// <summary>
        /// Renders sz as a filled, black-outlined glyph path on an off-screen bitmap the size of
        /// rect, then copies that bitmap to g at (0,0). The text is centered horizontally within
        /// rect's width.
        /// </summary>
        public static void DrawText(Rectangle rect, Graphics g, string sz, Font font, ContentAlignment align, Color ForeColor)
        {
            using (Bitmap temp = new Bitmap(rect.Width, rect.Height, g))
            {
                using (Graphics tempg = Graphics.FromImage(temp))
                {
                    StringFormat sfV = StringFormat.GenericTypographic;
                    float dpi = g.DpiY;
                    // The measured width plus 4 px sets the layout width, and that width is
                    // centered: rect width 200 with text width 96 gives a layout from x 50 to 150.
                    SizeF size = tempg.MeasureString(sz, font);
                    // leave a small margins around the text
                    int newWidth = (int)(size.Width) + 4;
                    Rectangle rectLayout = new Rectangle((rect.Width / 2) - (newWidth / 2), rect.Y, newWidth, rect.Height);

                    using (GraphicsPath gp = GetStringPath(sz, dpi, rectLayout, font, sfV))
                    {
                        // Anti-aliasing is set before filling and outlining, so the glyph edges
                        // come out smooth.
                        tempg.SmoothingMode = SmoothingMode.AntiAlias;
                        using (Brush b = new SolidBrush(ForeColor))
                        {
                            tempg.FillPath(b, gp);
                            tempg.DrawPath(System.Drawing.Pens.Black, gp);
                        }
                    }
                }
                // The bitmap lands at g's origin rather than at rect.X/rect.Y, while the text
                // inside uses rect.Y as its top.
                g.DrawImage(temp, 0, 0);
            }
        }

        #endregion

        #region background and GraphicsPath

        /// <summary>
        /// Theme.circular picks the fill style: a radial gradient from center to edge, or a
        /// top-to-bottom linear gradient across the path bounds.
        /// </summary>
        public static void Drawbck(Graphics g, Color colForegrnd, Color colBackgrnd, GraphicsPath path)
        {
            if (Theme.circular)
            {
                DrawbckEllipse(g, colForegrnd, colBackgrnd, path);
            }
            else
            {
                DrawbckRect(g, colForegrnd, colBackgrnd, path);
            }
        }

        private static void DrawbckEllipse(Graphics g, Color colForegrnd, Color colBackgrnd, GraphicsPath path)
        {
            using (PathGradientBrush pgb = new PathGradientBrush(path))
            {
                pgb.CenterColor = colForegrnd;

                // A single surround color applies to every edge point, so the gradient runs from
                // colForegrnd at the center to colBackgrnd all around.
                pgb.SurroundColors = (new Color[] { colBackgrnd });
                g.FillPath(pgb, path);
            }

        }

        private static void DrawbckRect(Graphics g, Color colForegrnd, Color colBackgrnd, GraphicsPath path)
        {
            // The gradient spans the path's bounding box vertically, from colForegrnd at the top
            // to colBackgrnd at the bottom.
            using (LinearGradientBrush lgb = new LinearGradientBrush(path.GetBounds(), colForegrnd, colBackgrnd,
                LinearGradientMode.Vertical))
            {
                g.FillPath(lgb, path);
            }
        }

        #endregion

        private static GraphicsPath GetStringPath(string s, float dpi, RectangleF rect, Font font, StringFormat format)
        {
            GraphicsPath path = new GraphicsPath();

            // Convert font size into appropriate coordinates
            float emSize = (dpi * font.SizeInPoints / 73);
            // A trailing space is appended to the string before it is turned into path outlines.
            path.AddString(s + " ", font.FontFamily,
                       (int)font.Style,
                       emSize, rect, format);

            return path;
        }

        /// <summary>
        /// Exact, case-sensitive scan of installed family names. If no match is found, it uses the
        /// system default family at the requested size rather than failing.
        /// </summary>
        public static Font getFontFromNameAndSize(string fontFamilyName, float fSize)
        {
            InstalledFontCollection installedFontCollection = new InstalledFontCollection();

            // Get the array of FontFamily objects.
            FontFamily[] fontFamilies = installedFontCollection.Families;
            foreach (FontFamily ff in fontFamilies)
            {
                if (ff.Name == fontFamilyName)
                {
                    return new Font(ff.Name, fSize);
                }
            }
            return new Font(SystemFonts.DefaultFont.FontFamily, fSize);
        }

        /// <summary>
        /// Measures the laid-out bounds of the whole string within an iWidth x iHeight box through
        /// one character range covering every character. It returns SizeF.Empty if no region comes
        /// back.
        /// </summary>
        public static SizeF MeasureDisplayStringWidth(Graphics graphics, string text, Font font, int iWidth, int iHeight)
        {
            StringFormat format = new StringFormat();
            RectangleF rect = new RectangleF(0, 0, iWidth, iHeight);
            CharacterRange[] ranges = 
			{ 
				new CharacterRange(0, text.Length)
			};
            Region[] regions = new Region[1];

            format.SetMeasurableCharacterRanges(ranges);

            regions = graphics.MeasureCharacterRanges(text, font, rect, format);
            if (regions != null && regions.Length != 0)
            {
                rect = regions[0].GetBounds(graphics);
                // The bounds are grown on each side by their own offset; a region at (2,3) sized
                // 50x10 comes out 54x16.
                rect.Inflate(rect.X, rect.Y);
                return rect.Size;
            }
            return SizeF.Empty;
        }
			
		#region handling Ctrl+A specifically for textboxes
		/// <summary>
		/// Key handler that gives TextBoxes Ctrl+A select-all; other senders and keys are ignored.
		/// </summary>
		internal static void handleCmdKeys(object sender, KeyEventArgs e)
        {
            if ((e.Control && e.KeyCode == Keys.A))
            {
                TextBox tb = sender as TextBox;
                if (tb != null)
                {
                    tb.SelectAll();
                }
            }
		}
		#endregion

		#region Run Or Save and file open and save dialogs
		/// <summary>
		/// Asks whether to open or save an attachment. Open writes the raw file to a downloads
		/// folder under the user's Personal folder and hands the path to the shell's "User_Run"
		/// action. Save asks for a target path and writes there. Any other result does nothing.
		/// </summary>
		internal static void RunOrSaveFile(IWin32Window ctrl, AttachmentItem attachment)
        {
            MessageResult res = MessageBox2Btns.Show(ctrl, 
                    ClientShell.getLanguagePhrase("Do you want to Open Or Save the File?"),
			  "Taltetra - " + ClientShell.getLanguagePhrase("Open / Save"),
			   ClientShell.getLanguagePhrase("Open"),
			   ClientShell.getLanguagePhrase("Save"), true);

            if (res == MessageResult.BTN1
               )
            {

                // Any impersonation started here is always reverted in the finally block, even if
                // writing the file throws.
                object otokenHandle = ClientShell.imperosonateIfneeded();

                string filename = null;
                try
                {
                    string tempLocation = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\TaltetraDownloads\";
                    filename = attachment.saveRawFileTo(tempLocation);
                }
                finally
                {
                    ClientShell.unimperosonateIfneeded(otokenHandle);
                }
                // Only a path actually returned by the save is handed to the shell to run.
                if (filename != null)
                {
                    ClientShell.getCurClientShell().Impersonate("User_Run", filename);
                }
            }
            else if (res == MessageResult.BTN2)
            {
                // Filter built from the file's extension: ".pdf" gives "*.pdf|*.pdf", so the
                // dialog offers only that type.
                string ext = Path.GetExtension(attachment.FileName);

                object otokenHandle = ClientShell.imperosonateIfneeded();
                try
                {

                    string nameToSave = saveFile(string.Format("*{0}|*{0}", ext), attachment.FileName);
                    if (nameToSave != null)
                    {
                        try
                        {
                            attachment.saveRawFileTo(nameToSave);
                        }
                        catch (Exception ex)
                        {
                            Log.LogMessage("exam.client.attachmentcontrol", LogLevel.CRITICAL,
                                 "attached file could not be saved ex={0}", ex.ToString());
                            MessageBoxEx.Show(ctrl, ClientShell.getLanguagePhrase("There was an Error Copying the file to your location")
                                + nameToSave, "Taltetra - " + ClientShell.getLanguagePhrase("Error"));
                        }
                    }
                }
                finally
                {
                    ClientShell.unimperosonateIfneeded(otokenHandle);
                }
            }
        }
        /// <summary>
        /// With a shell, the shell's "User_Open" action chooses the file and its result is cast to
        /// string. Without one, a local OpenFileDialog is shown. Returns null on cancel.
        /// </summary>
        public static string openFile(string filter, ClientShell _shell)
        {
            if (_shell != null)
            {
                return (string)_shell.Impersonate("User_Open", filter);

            }
            OpenFileDialog theDialog = new OpenFileDialog();
            theDialog.Title = "Taltetra - " + ClientShell.getLanguagePhrase("Open");

            theDialog.Filter = filter;

            if (theDialog.ShowDialog() == DialogResult.OK)
            {
                return theDialog.FileName;
            }
            return null;
        }

        /// <summary>
        /// Suggests the file name and folder from initFilePath, requires the folder to exist and
        /// confirms overwrites. Returns the chosen path, or null on cancel.
        /// </summary>
        public static string saveFile(string filter, string initFilePath)
        {
            SaveFileDialog theDialog = new SaveFileDialog();
            theDialog.Title = "Taltetra - " + ClientShell.getLanguagePhrase("Save");

            theDialog.Filter = filter;
            theDialog.CheckPathExists = true;
            theDialog.OverwritePrompt = true;
            theDialog.ValidateNames = true;
            theDialog.FileName = Path.GetFileName(initFilePath);
            theDialog.InitialDirectory = Path.GetDirectoryName(initFilePath);

            if (theDialog.ShowDialog() == DialogResult.OK)
            {
                return theDialog.FileName;
            }
            return null;
        }

        #endregion

        #region resize image
        /// <summary>
        /// A non-positive width or height returns the same image instance. Otherwise it returns a
        /// new bitmap stretched to exactly size, ignoring aspect ratio: 400x200 into 100x100 fills
        /// 100x100.
        /// </summary>
        internal static Image resizeImage(Image im, Size size)
        {
            if (size.Width <= 0 || size.Height <= 0)
            {
                return im;
            }
            Image retImage = new Bitmap(size.Width, size.Height);
            using (Graphics g = Graphics.FromImage(retImage))
            {
                g.DrawImage(im, 0, 0, size.Width, size.Height);
            }
            return retImage;
        }

        #endregion

    }
}
