/*
 * Names the native ICU common library that all P/Invoke declarations load.
 */
namespace Icu.PInvoke
{
    internal static class IcuDlls
    {
        public const string Common = "icuuc57.dll";
    }
}
