/*
 * Reads exactly bytesToRead bytes into the start of messageBuffer, looping because Read may return
 * fewer bytes than asked.
 */
using System.IO;

namespace EduPro.Client.RemoteControl
{
    public static class StreamExtensions
    {
        /// <summary>
        /// Stops early when Read returns 0. Asking for 8 and getting 5 then 3 gives true, while
        /// getting 5 then 0 gives false; asking for 0 returns true at once.
        /// </summary>
        public static bool GetAllTheBytes(this Stream stream, int bytesToRead, byte[] messageBuffer)
        {
            var bytesReadTotal = 0;
            int bytesRead;

            do
            {
                bytesRead = stream.Read(messageBuffer, bytesReadTotal, bytesToRead - bytesReadTotal);
                bytesReadTotal += bytesRead;
            } while (bytesReadTotal != bytesToRead && bytesRead != 0);

            return bytesReadTotal == bytesToRead;
        }
    }
}
