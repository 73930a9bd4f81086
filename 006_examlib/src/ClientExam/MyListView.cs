using System.Windows.Forms;

namespace ClientExam.UserControls
{
    /// <summary>The attachment list: a ListView that also reports its scrolling.</summary>
    public class MyListView : ListView
    {
        public event ScrollEventHandler Scroll;

        public MyListView()
        {
            DoubleBuffered = true;
        }

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);
            const int WM_VSCROLL = 0x115, WM_MOUSEWHEEL = 0x20A;
            if ((m.Msg == WM_VSCROLL || m.Msg == WM_MOUSEWHEEL) && Scroll != null)
                Scroll(this, new ScrollEventArgs(ScrollEventType.ThumbPosition, 0));
        }
    }
}
