/*
 * Normalizes a string to one of four Unicode normalization forms through ICU. Normalize fetches
 * the native normalizer for the form and preflights it to size a buffer. It then normalizes into
 * that buffer and throws if ICU reports a failure.
 */
using System;
using System.Text;
using Icu.PInvoke;

namespace Icu
{
    public static class Normalizer2
    {
        public static string Normalize(string text, NormalizationForm form)
        {
            var normalizer = GetNormalizer(form);

            var sb = CreateNormalizeBuffer(normalizer, text);

            UErrorCode errorCode;

            unorm2.unorm2_normalize_57(normalizer, text, text.Length, sb, sb.Capacity, out errorCode);

            if (errorCode > UErrorCode.U_ZERO_ERROR)
            {
                throw new Exception(string.Format("Error on urnom2_normalize, error: '{0}'", errorCode));
            }

            return sb.ToString();
        }

        private static StringBuilder CreateNormalizeBuffer(System.IntPtr normalizer, string text)
        {
            UErrorCode errorCode;
            // A null destination with capacity 0 makes ICU return the required length without
            // writing anything, and the status of this call is not checked. One unit is added for
            // the terminating null: NFD of "é" needs 2 units, so the capacity is 3.
            var length = unorm2.unorm2_normalize_57(normalizer, text, text.Length, null, 0, out errorCode) + 1;
            return new StringBuilder(length);
        }
        private static System.IntPtr GetNormalizer(NormalizationForm form)
        {
            // This is initialized because the switch may run no branch, and the check below reads
            // it.
            var errorCode = UErrorCode.U_ZERO_ERROR;
            
            var normalizer = System.IntPtr.Zero;
            switch (form)
            {
                case NormalizationForm.FormC:
                    // Returned instances are owned by ICU and are never closed here.
                    normalizer = unorm2.unorm2_getNFCInstance_57(out errorCode);
                    break;
                case NormalizationForm.FormD:
                    normalizer = unorm2.unorm2_getNFDInstance_57(out errorCode);
                    break;
                case NormalizationForm.FormKC:
                    normalizer = unorm2.unorm2_getNFKCInstance_57(out errorCode);
                    break;
                case NormalizationForm.FormKD:
                    normalizer = unorm2.unorm2_getNFKDInstance_57(out errorCode);
                    break;
            }

            if (errorCode > UErrorCode.U_ZERO_ERROR)
            {
                throw new Exception(string.Format("Error on norm2_getNFXXInstance, error: '{0}', form: '{1}'", errorCode, form));
            }

            return normalizer;
        }
    }
}
