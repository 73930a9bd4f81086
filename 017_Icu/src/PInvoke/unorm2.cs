/*
 * Declares the ICU calls that fetch the four standard normalizer instances and run a
 * normalization, as used by Normalizer2.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Icu.PInvoke
{
    internal static class unorm2
    {
        [DllImport(IcuDlls.Common, CallingConvention = CallingConvention.Cdecl)]
        public static extern System.IntPtr unorm2_getNFCInstance_57(out UErrorCode pErrorCode);

        [DllImport(IcuDlls.Common, CallingConvention = CallingConvention.Cdecl)]
        public static extern System.IntPtr unorm2_getNFDInstance_57(out UErrorCode pErrorCode);

        [DllImport(IcuDlls.Common, CallingConvention = CallingConvention.Cdecl)]
        public static extern System.IntPtr unorm2_getNFKCInstance_57(out UErrorCode pErrorCode);

        [DllImport(IcuDlls.Common, CallingConvention = CallingConvention.Cdecl)]
        public static extern System.IntPtr unorm2_getNFKDInstance_57(out UErrorCode pErrorCode);

        /// <summary>
        /// Returns the normalized length in UTF-16 units, and with a null dest and capacity 0 it
        /// only measures. dest is marshaled as a writable buffer of the StringBuilder's capacity,
        /// so capacity must not exceed it.
        /// </summary>
        [DllImport(IcuDlls.Common, CallingConvention = CallingConvention.Cdecl)]
        public static extern int unorm2_normalize_57(
            IntPtr norm2,
            [MarshalAs(UnmanagedType.LPWStr)] string src,
            int length,
            [MarshalAs(UnmanagedType.LPWStr)] StringBuilder dest,
            int capacity,
            out UErrorCode pErrorCode);
    }
}
