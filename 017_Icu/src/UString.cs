using System;
using System.Text;
using Icu.PInvoke;

namespace Icu
{
    public static class UString
    {
        /// <summary>
        /// Options bit set, used with foldCase.
        /// </summary>
        /// <stable>ICU 3.2</stable>
        public enum FoldCaseOption
        {
            /// <summary>
            /// Default mode for case folding.
            /// </summary>
            /// <stable>ICU 3.2</stable>
            Default = ustring.U_FOLD_CASE_DEFAULT,

            /// <summary>
            /// Use the special mappings for the Turkic (tr/az) <tt>dotted</tt>/
            /// <tt>dotless i</tt> cases.
            /// </summary>
            /// <stable>ICU 3.2</stable>
            ExcludeSpecialI = ustring.U_FOLD_CASE_EXCLUDE_SPECIAL_I
        }
        public static string FoldCase(string text, FoldCaseOption option = FoldCaseOption.Default)
        {
            var sb = CreateFoldCaseBuffer(text, option);

            UErrorCode errorCode;

            ustring.u_strFoldCase_57(sb, sb.Capacity, text, text.Length, (int)option, out errorCode);

            if (errorCode > UErrorCode.U_ZERO_ERROR)
            {
                throw new Exception(string.Format("Error on u_strFoldCase, error: '{0}'", errorCode));
            }

            return sb.ToString();
        }

        private static StringBuilder CreateFoldCaseBuffer(string text, FoldCaseOption option)
        {
            UErrorCode errorCode;
            var length = ustring.u_strFoldCase_57(null, 0, text, text.Length, (int)option, out errorCode) + 1;
            return new StringBuilder(length);
        }
    }
}
