/*
 * Declares the native ICU break iterator calls and constants that BreakWords uses: open, first,
 * next, rule status and close, all with the Cdecl convention.
 */
using System.Runtime.InteropServices;

namespace Icu.PInvoke
{
    internal static class ubrk
    {
        /// <summary>
        /// Each LIMIT equals the next category's start, giving contiguous half-open ranges of width
        /// 100.
        /// </summary>
        public enum UWordBreak
        {
            UBRK_WORD_NONE = 0,
            UBRK_WORD_NONE_LIMIT = 100,
            UBRK_WORD_NUMBER = 100,
            UBRK_WORD_NUMBER_LIMIT = 200,
            UBRK_WORD_LETTER = 200,
            UBRK_WORD_LETTER_LIMIT = 300,
            UBRK_WORD_KANA = 300,
            UBRK_WORD_KANA_LIMIT = 400,
            UBRK_WORD_IDEO = 400,
            UBRK_WORD_IDEO_LIMIT = 500
        }

        /// <summary>
        /// Passed by value, so the declaration order must match ICU's numbering; UBRK_WORD is 1.
        /// </summary>
        public enum UBreakIteratorType
        {
            UBRK_CHARACTER, 
            UBRK_WORD, 
            UBRK_LINE, 
            UBRK_SENTENCE, 
            UBRK_TITLE,
            UBRK_COUNT
        }

        /// <summary>
        /// Value that next returns once no boundary remains.
        /// </summary>
        public static int UBRK_DONE = -1;

        /// <summary>
        /// A null locale selects ICU's default locale. text is a UTF-16 buffer that must stay valid
        /// until close, and textLength counts code units.
        /// </summary>
        [DllImport(IcuDlls.Common, CallingConvention = CallingConvention.Cdecl)]
        public static extern System.IntPtr ubrk_open_57(
            UBreakIteratorType type,
            [MarshalAs(UnmanagedType.LPStr)] string locale,
            System.IntPtr text,
            int textLength,
            out UErrorCode status);

        [DllImport(IcuDlls.Common, CallingConvention = CallingConvention.Cdecl)]
        public static extern int ubrk_first_57(System.IntPtr bi);

        [DllImport(IcuDlls.Common, CallingConvention = CallingConvention.Cdecl)]
        public static extern int ubrk_next_57(System.IntPtr bi);

        [DllImport(IcuDlls.Common, CallingConvention = CallingConvention.Cdecl)]
        public static extern int ubrk_getRuleStatus_57(System.IntPtr bi);

        [DllImport(IcuDlls.Common, CallingConvention = CallingConvention.Cdecl)]
        public static extern void ubrk_close_57(System.IntPtr bi);
    }
}
