using System;
using System.Runtime.InteropServices;

namespace EduPro.Client
{
    public class DWMAPI
    {
        [DllImport("dwmapi.dll")]
        public static extern int DwmSetWindowAttribute(
            IntPtr hwnd,
            DWMWINDOWATTRIBUTE attr,    
            IntPtr attrValue, // pointer of value type.
            int attrSize); // size of value type. 

        [DllImport("dwmapi.dll")]
        public static extern int DwmGetWindowAttribute(
            IntPtr hwnd, 
            DWMWINDOWATTRIBUTE attr,
            IntPtr attrValue, // pointer of value type.
            int attrSize); // size of value type.

        /// <summary>
	/// The enumerated type defines the value to be set.  
	/// </summary>
        public enum DWMWINDOWATTRIBUTE:uint
        {
            NCRenderingEnabled = 1,
            NCRenderingPolicy,
            TransitionsForceDisabled,
            AllowNCPaint, 
            CaptionButtonBounds,
            NonClientRtlLayout, 
            ForceIconicRepresentation,
            Flip3DPolicy,
            ExtendedFrameBounds,
            HasIconicBitmap,
            DisallowPeek,
            ExcludedFromPeek,
            Cloak,
            Cloaked,
            FreezeRepresentation
        }        
    }
}
