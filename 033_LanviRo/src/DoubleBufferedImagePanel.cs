using DevComponents.DotNetBar;
using System.Linq;
using System.Windows.Forms;
namespace LanviRo
{
    /// <summary>
    /// Panel control derived from PanelEx but with double-buffer support enabled.
    /// </summary>
    public class DoubleBufferedImagePanel : PanelEx
    {
        public DoubleBufferedImagePanel()
        {
            this.DoubleBuffered = true;
            Handle.ToString();
        }

        /// <summary>
        /// Gets or sets whether to use double-buffering for control painting.
        /// </summary>
        public new bool DoubleBuffered
        {
            get { return base.DoubleBuffered; }
            set { base.DoubleBuffered = value; }
        }
    }
}
