using System;
using System.Drawing;
using examdata.client.examProperties.answers;

namespace examlib.UserControls.ColorPicUI
{
    public class ColorChangeEventArgs : EventArgs
    {
        public Color color;
        public ColorChangeEventArgs(Color c) { color = c; }
    }

    public class PenWidthChangeEventArgs : EventArgs
    {
        public int width;
        public PenWidthChangeEventArgs(int w) { width = w; }
    }

    public class DrawModeChangeEventArgs : EventArgs
    {
        public PaletteConfig.DrawType Mode;
        public DrawModeChangeEventArgs(PaletteConfig.DrawType mode) { Mode = mode; }
    }
}
