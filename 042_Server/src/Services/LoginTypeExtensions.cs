/*
 * Converts login types to the upper-case names used in logon command text.
 */
using System;
using SharedDataModels.RemoteLogon;

namespace Server.Services
{
    public static class LoginTypeExtensions
    {
        public static string ToMessageString(this LoginType? loginType)
        {
            // A null type falls back to Windows, giving WINDOWS.
            return !loginType.HasValue ? LoginType.Windows.ToMessageString() : loginType.Value.ToMessageString();
        }

        public static string ToMessageString(this LoginType loginType)
        {
            switch (loginType)
            {
                case LoginType.Windows:
                    return "WINDOWS";
                case LoginType.Novell:
                    return "NOVELL";
                case LoginType.CC3:
                    return "CC3";
                default:
                    // Any value other than the three mapped ones throws, so a new enum member
                    // needs its own case here.
                    throw new ArgumentOutOfRangeException();
            }
        }
    }
}
