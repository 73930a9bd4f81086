/*
 * Wraps one accepted TCP connection with locked read and write helpers, and exposes its socket
 * handle and remote port. Reads and writes use separate locks, so a blocking read doesn't hold up
 * writes. Close takes both locks, read then write, so it waits for any read or write in progress
 * and then clears the stream. After that, reads return false and writes do nothing.
 */
using System;
using System.Net;
using System.Net.Sockets;

namespace EduPro.Client.RemoteControl
{
    public class RemoteControlClient : IRemoteControlClient
    {
        private readonly TcpClient _client;

        private readonly object _streamReadLock = new object();
        private readonly object _streamWriteLock = new object();

        private NetworkStream _stream;

        public RemoteControlClient(TcpClient client)
        {
            _client = client;
            _stream = _client.GetStream();
        }

        public virtual IntPtr Handle => _client.Client.Handle;

        public virtual int Port => ((IPEndPoint) _client.Client.RemoteEndPoint).Port;

        public virtual bool ReadFromConsole(int bytesToRead, byte[] messageBuffer)
        {
            lock (_streamReadLock)
            {
                return _stream?.GetAllTheBytes(bytesToRead, messageBuffer) ?? false;
            }
        }

        public void WriteToConsole(byte[] buffer)
        {
            lock (_streamWriteLock)
            {
                _stream?.Write(buffer, 0, buffer.Length);
            }
        }

        public virtual void Close()
        {
            lock (_streamReadLock)
            {
                lock (_streamWriteLock)
                {
                    _stream = null;
                    _client.Close();
                }
            }
        }
    }
}
