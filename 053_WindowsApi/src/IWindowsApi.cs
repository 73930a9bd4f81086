using System;

namespace WindowsApi
{
    public interface IWindowsApi
    {
        IntPtr SetParent(IntPtr hWndChild, IntPtr hWndNewParent);
        bool MoveWindow(IntPtr hWnd, int x, int y, int nWidth, int nHeight, bool bRepaint);
        int SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong);
    }
}
