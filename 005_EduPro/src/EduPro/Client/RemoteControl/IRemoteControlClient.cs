/*
 * A console-side endpoint with a window handle and a port. It reads a requested byte count into a
 * buffer supplied by the caller, reporting success as a bool, writes bytes, and closes.
 */
using System;

namespace EduPro.Client.RemoteControl
{
    public interface IRemoteControlClient
    {
        IntPtr Handle { get; }
        int Port { get; }
        bool ReadFromConsole(int bytesToRead, byte[] messageBuffer);
        void WriteToConsole(byte[] buffer);
        void Close();
    }
}
