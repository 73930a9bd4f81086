/*
 * Declares ICU's case-folding call and its option values. UString.FoldCase calls it once with a
 * null buffer to get the length, then again into a buffer one unit larger.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace Icu.PInvoke
{
    internal static class ustring
    {
        public const int U_FOLD_CASE_DEFAULT = 0;
        public const int U_FOLD_CASE_EXCLUDE_SPECIAL_I = 1;

        [DllImport(IcuDlls.Common, CallingConvention = CallingConvention.Cdecl)]
        public static extern int u_strFoldCase_57(
            [MarshalAs(UnmanagedType.LPWStr)] StringBuilder dest,
	        int destCapacity,
            [MarshalAs(UnmanagedType.LPWStr)] string source,
	        int sourceLength,
	        int options,
            out UErrorCode pErrorCode);
    }
}
