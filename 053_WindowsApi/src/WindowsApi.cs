using System;

namespace WindowsApi
{
    public class WindowsApi : IWindowsApi
    {
        public const int GWL_STYLE = -16;
        public const int WS_VISIBLE = 0x10000000;

        public IntPtr SetParent(IntPtr hWndChild, IntPtr hWndNewParent)
        {
            return User32.SetParent(hWndChild, hWndNewParent);
        }

        public bool MoveWindow(IntPtr hWnd, int x, int y, int nWidth, int nHeight, bool bRepaint)
        {
            return User32.MoveWindow(hWnd, x, y, nWidth, nHeight, bRepaint);
        }

        public int SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong)
        {
            return User32.SetWindowLong(hWnd, nIndex, dwNewLong);
        }
    }
}
