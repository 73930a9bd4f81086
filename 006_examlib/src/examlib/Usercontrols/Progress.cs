/*
 * Draws a horizontal progress bar itself in OnPaint and lays a centred text label on top of it.
 * Value sets the filled length relative to MaxValue and triggers a repaint. With
 * bDisplayWarningColors set, the fill is a gradient from ForeColor toward ForeWarnColor; otherwise
 * it is solid ForeColor. The label's font and position are recalculated whenever the label or the
 * control changes size, which keeps the text centred and clamped to the top-left corner.
 */
using examdata;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Windows.Forms;

namespace examlib.UserControls
{
    public class Progress : UserControl
    {
        private IContainer components = null;
        /// <summary>
        /// The current position is stored exactly as given, with no range checks.
        /// </summary>
        private int _val;
        private Label ProgressText;
        /// <summary>
        /// This is the scale maximum. Changing it, or either colour, does not invalidate the
        /// control, so the change appears only at the next repaint.
        /// </summary>
        private int _max = 100;
        private Color _EndForeColor = Color.Red;
        private bool _bDisplayWarningColors;

        public Progress()
        {
            this.InitializeComponent();
        }

        private void InitializeComponent()
        {
            this.ProgressText = new System.Windows.Forms.Label();
            this.SuspendLayout();
            this.ProgressText.AutoSize = true;
            this.ProgressText.BackColor = System.Drawing.Color.Transparent;
            this.ProgressText.Location = new System.Drawing.Point(52, 5);
            this.ProgressText.Name = "ProgressText";
            this.ProgressText.Size = new System.Drawing.Size(35, 13);
            this.ProgressText.TabIndex = 0;
            this.ProgressText.Text = "label1";
            this.ProgressText.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.ProgressText.SizeChanged += new System.EventHandler(this.ProgressText_SizeChanged);
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.ProgressText);
            this.Name = "Progress";
            this.Size = new System.Drawing.Size(150, 25);
            this.SizeChanged += new System.EventHandler(this.Progress_SizeChanged);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        public int Value
        {
            get
            {
                return this._val;
            }
            set
            {
                this._val = value;
                // Invalidate schedules OnPaint, so the filled length follows the new value.
                this.Invalidate();
            }
        }

        /// <summary>
        /// Reads and writes the overlay label's text instead of the control's own Text.
        /// </summary>
        public string Text
        {
            get
            {
                return this.ProgressText.Text;
            }
            set
            {
                this.ProgressText.Text = value;
            }
        }

        public int MaxValue
        {
            get
            {
                return this._max;
            }
            set
            {
                this._max = value;
            }
        }

        public bool bDisplayWarningColors
        {
            get
            {
                return this._bDisplayWarningColors;
            }
            set
            {
                this._bDisplayWarningColors = value;
            }
        }

        public System.Drawing.Color ForeWarnColor
        {
            get
            {
                return this._EndForeColor;
            }
            set
            {
                this._EndForeColor = value;
            }
        }

        public System.Drawing.Color TextColor
        {
            get
            {
                return this.ProgressText.ForeColor;
            }
            set
            {
                this.ProgressText.ForeColor = value;
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // The fill width in pixels is Width * Value / (MaxValue - 1), truncated. For example,
            // a width of 150, a value of 50 and a max of 100 give 7500 / 99 = 75.75, so 75 pixels.
            int zvalwid = (int)((double)this.Width * (double)this._val / (double)(this.MaxValue - 1));
            if (!this.bDisplayWarningColors)
            {
                using (Brush brush = new SolidBrush(this.ForeColor))
                {
                    // The background is cleared first, so a shorter fill from a lower value leaves
                    // no trace of the previous bar. A 1-pixel black border is then drawn around
                    // the full control.
                    e.Graphics.Clear(this.BackColor);
                    e.Graphics.FillRectangle(brush, 0, 0, zvalwid, this.Height);
                    e.Graphics.DrawRectangle(Pens.Black, 0, 0, this.Width - 1, this.Height - 1);
                }
            }
            else
            {
                // The gradient spans the whole control width, not just the fill. A partly filled
                // bar therefore shows only the start of the colour ramp and reaches ForeWarnColor
                // only near full.
                using (LinearGradientBrush brush2 = new LinearGradientBrush(new Point(0, this.Height / 2), new Point(this.Width, this.Height / 2), this.ForeColor, this.ForeWarnColor))
                {
                    e.Graphics.Clear(this.BackColor);
                    e.Graphics.FillRectangle(brush2, 0, 0, zvalwid, this.Height);
                    e.Graphics.DrawRectangle(Pens.Black, 0, 0, this.Width - 1, this.Height - 1);
                }
            }
        }

        private void ProgressText_SizeChanged(object sender, EventArgs e)
        {
            this.RepositionText();
        }

        private void RepositionText()
        {
            // The label font is rebuilt in bold from the control's font family at
            // Theme.ProgressFontSize on every reposition.
            this.ProgressText.Font = new Font(this.Font.FontFamily, Theme.ProgressFontSize, FontStyle.Bold);
            // Centres the label. A 150 by 25 control with a 35 by 13 label gives x 58 and y 6.
            // Negative results are clamped to 0, so oversized text starts at the top-left.
            int x = (this.Width / 2) - (this.ProgressText.Width / 2);
            int y = (this.Height / 2) - (this.ProgressText.Height / 2);
            if (x < 0)
            {
                x = 0;
            }
            if (y < 0)
            {
                y = 0;
            }
            this.ProgressText.Location = new Point(x, y);
        }

        /// <summary>
        /// Resizing the control re-centres the text, just as resizing the label does.
        /// </summary>
        private void Progress_SizeChanged(object sender, EventArgs e)
        {
            this.RepositionText();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
