/*
 * Defines the connection-id message, an empty placeholder for unknown message types, and the
 * native handshake call that takes a socket handle and an AES key and IV.
 */
using System;
using System.Linq;
using System.Text;

namespace EduPro.Client.RemoteControl
{
    public class ConnectionId : IRemoteControlMessage
    {
        /// <summary>
        /// Decodes UTF-8 up to the first zero byte of Data, without regard to Header.Length; "abc"
        /// followed by a zero byte gives "abc".
        /// </summary>
        public string Id => Encoding.UTF8.GetString(Payload.TakeWhile(c => c != 0).ToArray());
        public MessageHeader Header { get; set; }
        public byte[] Payload => Data;
        public byte[] Data { get; set; }
    }

    public class UnknownMessageType : IRemoteControlMessage
    {
        public byte[] Payload => new byte[0];
    }

    public class RemoteControl
    {
        [System.Runtime.InteropServices.DllImport("TaltetraControlServer.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        public static extern bool RSDoSecretHandshake(IntPtr socket, byte[] aesKey, byte[] aesIv);
    }
}
