/*
 * Adjusts Windows desktop-compositor peek behaviour in two independent ways: one method writes a
 * per-user registry switch for the whole feature, and the other marks a single window as excluded
 * from peek through the DWM API.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Win32;

namespace EduPro.Client {

    public static class AeroPeek
    {
        public static void EnableAeroPeek(bool enable = true)
        {
            const string keyName = @"HKEY_CURRENT_USER\Software\Microsoft\Windows\DWM"; 
            const string valueName = "EnableAeroPeek"; 

            //to disable(hide thumbnails) on hover 
            //set value to 0
            Registry.SetValue(keyName, valueName, enable ? 1 : 0);
        }

        public static void ExcludeFromPeek(IntPtr handle)
        {
            // ExcludeFromPeek: That's value = 1.
            IntPtr ptrVal = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(int))); 
            // DwmSetWindowAttribute takes a pointer to the value, so the int 1 is written into
            // unmanaged memory allocated just above and freed right after the call.
            Marshal.WriteInt32(ptrVal, 1); 
            DWMAPI.DwmSetWindowAttribute(handle, 
                DWMAPI.DWMWINDOWATTRIBUTE.ExcludedFromPeek, 
                ptrVal, 
                sizeof(int));
            Marshal.FreeHGlobal(ptrVal);
        }
    }
}
