/*
 * A PanelEx that paints with double buffering, creates its window handle as soon as it is
 * constructed, and exposes Size as read-only through this type.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using examdata.client.examProperties;
using examdata.client;

namespace examlib.UserControls.Draggable
{
    public class DoubleBufferedImagePanel : DevComponents.DotNetBar.PanelEx
    {
        public DoubleBufferedImagePanel()
        {
            DoubleBuffered = true;
            // Reading Handle forces the window handle to be created now rather than on first show.
            IntPtr temp = Handle;
        }

        /// <summary>
        /// This hides the base Size with a getter only, so code typed as this class cannot assign
        /// Size.
        /// </summary>
        public new Size Size
        {
            get { return base.Size; }
        }
    }
}
