/*
 * Asks a native library for a server host taken from a DNS TXT record and returns it as an
 * IPAddress, or null. On a non-success code it fetches the library's failure text into a large
 * buffer and logs it. Any exception, such as the library failing to load, is logged and also
 * yields null.
 */
using System;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;

namespace EduPro.Client
{
    public class DnsTxtRecordLookup
    {
        private static readonly log4net.ILog Log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Declaration order matters here: the native return code is cast straight to this enum, so
        /// 0 is Success, 1 is InvalidParams, and so on.
        /// </summary>
        public enum GetDnsTxtRecordHostReturnCode
        {
            Success,
            InvalidParams,
            BufferTooSmall,
            HostNotFound,
            Timeout
        }

        [DllImport("DNSDiscoveryLib.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        private static extern UInt32 GetDNSTxtRecordHost([MarshalAs(UnmanagedType.LPWStr)]StringBuilder hostOut, UInt32 strLen);

        [DllImport("DNSDiscoveryLib.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        private static extern UInt32 GetFailureInfo([MarshalAs(UnmanagedType.LPWStr)]StringBuilder hostOut, UInt32 strLen);

        public static IPAddress FindServerByDnsTextRecordLookup()
        {
            IPAddress address = null;
            try
            {
                StringBuilder hostOut = new StringBuilder(128);
                // The length passed is the capacity plus one, which is 129 for the 128-character
                // buffer.
                var retCodeAsUint = GetDNSTxtRecordHost(hostOut, Convert.ToUInt32(hostOut.Capacity + 1));

                var retCode = (DnsTxtRecordLookup.GetDnsTxtRecordHostReturnCode)((int)retCodeAsUint);

                if (retCode == DnsTxtRecordLookup.GetDnsTxtRecordHostReturnCode.Success)
                {
                    // If the returned text is not a literal IP address, TryParse leaves address
                    // null.
                    IPAddress.TryParse(hostOut.ToString(), out address);
                }
                else
                {
                    StringBuilder failureInfo = new StringBuilder(512 * 1024);
                    // The return value of the failure query is ignored; whatever text was written
                    // into the buffer is logged.
                    var _ = GetFailureInfo(failureInfo, Convert.ToUInt32(failureInfo.Capacity + 1));
                    string traceMessage = $"DnsTxtRecordLookup.FindServerByDNSTextRecordLookup : unsuccessful lookup. Error from native DLL: {retCode.ToString()}\nExtra info: {failureInfo.ToString()}";
                    Log.Info(traceMessage);
                }
            }
            catch (Exception ex)
            {
                Log.Error("FindServerByDNSTextRecordLookup caught exception:", ex);
            }

            return address;
        }
    }
}
