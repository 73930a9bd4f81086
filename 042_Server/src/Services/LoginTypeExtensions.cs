using System;
using SharedDataModels.RemoteLogon;

namespace Server.Services
{
    public static class LoginTypeExtensions
    {
        public static string ToMessageString(this LoginType? loginType)
        {
            return !loginType.HasValue ? LoginType.WINDOWS.ToMessageString() : loginType.Value.ToMessageString();
        }

        public static string ToMessageString(this LoginType loginType)
        {
            switch (loginType)
            {
                case LoginType.WINDOWS:
                    return "WINDOWS";
                case LoginType.NOVELL:
                    return "NOVELL";
                case LoginType.CC3:
                    return "CC3";
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }
    }
}
