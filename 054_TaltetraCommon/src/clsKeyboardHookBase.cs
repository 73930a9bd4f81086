using System;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace TaltetraCommon
{
    public enum KeyboardFilterOp
    {
        Allow,
        Block
    }

    /// <summary>
    /// A low-level keyboard hook (user32 SetWindowsHookEx, WH_KEYBOARD_LL; Windows only) that asks
    /// KeyPressFilter for every key down and up whether the key reaches the system.
    /// </summary>
    public abstract class clsKeyboardHookBase
    {
        private const int WH_KEYBOARD_LL = 13;
        private const int WM_KEYDOWN = 0x0100;
        private const int WM_KEYUP = 0x0101;
        private const int WM_SYSKEYDOWN = 0x0104;
        private const int WM_SYSKEYUP = 0x0105;

        private delegate IntPtr LowLevelKeyboardProc(int nCode, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll", SetLastError = true)]
        private static extern IntPtr SetWindowsHookEx(int idHook, LowLevelKeyboardProc lpfn, IntPtr hMod, uint dwThreadId);

        [DllImport("user32.dll", SetLastError = true)]
        private static extern bool UnhookWindowsHookEx(IntPtr hhk);

        [DllImport("user32.dll")]
        private static extern IntPtr CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
        private static extern IntPtr GetModuleHandle(string lpModuleName);

        // Kept in a field so the delegate handed to user32 is not collected while hooked.
        private LowLevelKeyboardProc m_HookProc;
        private IntPtr m_HookHandle = IntPtr.Zero;

        protected abstract KeyboardFilterOp KeyPressFilter(int vkCode, bool keyDown);

        public void HookKeyboard()
        {
            if (m_HookHandle != IntPtr.Zero)
            {
                return;
            }

            m_HookProc = HookCallback;
            using (Process current = Process.GetCurrentProcess())
            using (ProcessModule module = current.MainModule)
            {
                m_HookHandle = SetWindowsHookEx(WH_KEYBOARD_LL, m_HookProc, GetModuleHandle(module.ModuleName), 0);
            }
        }

        public void UnhookKeyboard()
        {
            if (m_HookHandle == IntPtr.Zero)
            {
                return;
            }

            UnhookWindowsHookEx(m_HookHandle);
            m_HookHandle = IntPtr.Zero;
        }

        private IntPtr HookCallback(int nCode, IntPtr wParam, IntPtr lParam)
        {
            if (nCode >= 0)
            {
                int message = wParam.ToInt32();
                bool keyDown = message == WM_KEYDOWN || message == WM_SYSKEYDOWN;
                if (keyDown || message == WM_KEYUP || message == WM_SYSKEYUP)
                {
                    // KBDLLHOOKSTRUCT starts with the virtual-key code.
                    int vkCode = Marshal.ReadInt32(lParam);
                    if (KeyPressFilter(vkCode, keyDown) == KeyboardFilterOp.Block)
                    {
                        return new IntPtr(1);
                    }
                }
            }
            return CallNextHookEx(m_HookHandle, nCode, wParam, lParam);
        }
    }
}
