/*
 * Switches a ProgressBar between an animated marquee for unknown progress and ordinary blocks for
 * measured progress.
 */
using System.Windows.Forms;

namespace ZenlaLio.UI
{
    public static class ControlExtensions
    {
        public static void SetInDeterminate(this ProgressBar progessbar, bool isInDeterminate)
        {
            progessbar.Style = isInDeterminate ? System.Windows.Forms.ProgressBarStyle.Marquee : System.Windows.Forms.ProgressBarStyle.Blocks;

        }
    }

}
