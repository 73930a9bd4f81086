// Stands in for the Graphing.V3 chart library (PieChart, PieSlice, Render.DrawChart): draws a pie of the
// slices' shares into a bitmap of ImageSize, with an optional border and the key title above it.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using Graphing.V3.Pie;

namespace Graphing.V3.Pie
{
    public class PieSlice
    {
        public PieSlice(float value, Color color, string text)
        {
            Value = value;
            Color = color;
            Text = text;
        }

        public float Value { get; }
        public Color Color { get; }
        public string Text { get; }
    }

    public class PieChart
    {
        public List<PieSlice> PieSliceCollection { get; } = new List<PieSlice>();
        public string KeyTitle { get; set; } = "";
        public FontStyle KeyTitleFontStyle { get; set; }
        public Size ImageSize { get; set; } = new Size(200, 200);
        public bool AutoSize { get; set; }
        public int Diameter { get; set; } = 180;
        public bool GraphBorder { get; set; }
        public int Thickness { get; set; } = 1;
        public Color Color { get; set; } = Color.White;
    }
}

namespace Graphing.V3
{
    public class Render
    {
        public Image DrawChart(PieChart chart)
        {
            var size = chart.ImageSize;
            var diameter = chart.AutoSize ? Math.Min(size.Width, size.Height) - 2 * chart.Thickness : chart.Diameter;
            var bmp = new Bitmap(size.Width, size.Height);
            using (var g = Graphics.FromImage(bmp))
            {
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.Clear(chart.Color);
                var top = 0f;
                if (!string.IsNullOrEmpty(chart.KeyTitle))
                    using (var font = new Font(FontFamily.GenericSansSerif, 8, chart.KeyTitleFontStyle))
                    {
                        g.DrawString(chart.KeyTitle, font, Brushes.Black, 0, 0);
                        top = font.GetHeight(g);
                    }

                var rect = new RectangleF((size.Width - diameter) / 2f, top + (size.Height - top - diameter) / 2f, diameter, diameter);
                float total = 0;
                foreach (var slice in chart.PieSliceCollection) total += slice.Value;
                float start = -90;
                if (total > 0)
                    foreach (var slice in chart.PieSliceCollection)
                    {
                        var sweep = 360f * slice.Value / total;
                        using (var brush = new SolidBrush(slice.Color)) g.FillPie(brush, rect.X, rect.Y, rect.Width, rect.Height, start, sweep);
                        start += sweep;
                    }

                if (chart.GraphBorder)
                    using (var pen = new Pen(Color.Black, chart.Thickness)) g.DrawEllipse(pen, rect);
            }

            return bmp;
        }
    }
}
