using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;

/// <summary>
/// This class is used to cache the results of peer ServerSecurity checks. Using named pipes and tcp/ip loopback requires
/// that the server process for these is verified as having a valid signature, from the correct signer, signed using an
/// approved certificate (EV Code Signing)
/// </summary>
namespace Utilities
{
    public class PeerCache
    {
        const uint VP_RESULT_TRUST_OK = 0;
        const uint VP_RESULT_NOT_TRUSTED = 1;
        const uint VP_RESULT_ACCESS_DENIED = 2;
        const uint VP_RESULT_PIPE_INVALID = 3;

        static PeerCache _instance;
        private List<uint> _cachedPeers = new List<uint>();
        bool _running = true;
        private object _lock = new object();

        private PeerCache()
        {
        }

        /// <summary>
        /// This instantiator is for unit testing to prevent the singleton behaviour of the class.
        /// It enables tests to construct a new instance of the class, since using the public Instance property accesses the static
        /// _instance property, which stops the first unit test from working.
        /// </summary>
        /// <param name="testOnly">Set this to string "I am a unit test"</param>
        public PeerCache(string testOnly)
        {
            if(testOnly != "I am a unit test")
                throw new NotImplementedException();
        }
        /// <summary>
        /// Returns a singleton instance of the PeerCache class
        /// </summary>
        public static PeerCache Instance
        {
            get
            {
                if (_instance == null)
                {
                    _instance = new PeerCache();
                    // Start a thread to flush the cache
                    var thread = new Thread(_instance.CacheFlushThread);
                    thread.IsBackground = true;
                    thread.Start();
                }
                return _instance;
            }
        }

        /// <summary>
        /// returns true if the client server handle is verified
        /// </summary>
        /// <param name="handle">The handle to check</param>
        /// <returns>True if the handle's process is cached or has valid signatures/signer/certificate</returns>
        public bool CheckPipeServer(int handle)
        {
            long processID = 0;
            bool result = false;
            GetNamedPipeServerProcessId((IntPtr)handle, out processID);
            if (processID != 0)
            {
                result = CheckPeer((uint)processID);
            }
            return result;
        }

        /// <summary>
        /// returns true if the client pipe handle is verified
        /// </summary>
        /// <param name="handle">The handle to check</param>
        /// <returns>True if the handle's process is cached or has valid signatures/signer/certificate</returns>
        public bool CheckPipeClient(int handle)
        {
            long processID = 0;
            bool result = false;
            GetNamedPipeClientProcessId((IntPtr)handle, out processID);
            if (processID != 0)
            {
                result = CheckPeer((uint)processID);
            }
            return result;
        }

        /// <summary>
        /// Checks to see if a process handle's server process is verified
        /// </summary>
        /// <param name="pid">The process ID to check</param>
        /// <returns>True if the cache contains the ID of has valid signatures/signer/certificate</returns>
        public bool CheckPeer(UInt32 pid)
        {
            // Lock the cache first
            lock(_lock)
            {
                if (_cachedPeers.Contains(pid))
                    return true;
            }
            // The peer is not cached, so call the VerifyPeer function
            bool result = VerifyPeer(pid) == VP_RESULT_TRUST_OK;
            // If its verified, lock the cache and add the result to the cache
            if (result)
            {
                lock (_lock)
                {
                    _cachedPeers.Add(pid);
                }
            }
            return result;
        }
        /// <summary>
        /// This thread checks for deleted processes every 10 seconds and removes them from the cache
        /// </summary>
        void CacheFlushThread()
        {
            while (_running)
            {
                var deletelist = new List<UInt32>();
                var processes = Process.GetProcesses();
                lock (_lock)
                {
                    foreach (var pid in _cachedPeers)
                    {
                        if (!processes.Any(p => p.Id == pid))
                        {
                            deletelist.Add(pid);
                        }
                    }
                    foreach (var pid in deletelist)
                    {
                        _cachedPeers.Remove(pid);
                    }
                }
                Thread.Sleep(10 * 1000);
            }
        }

        [DllImport("kernel32.dll", SetLastError = true)]
        static extern bool GetNamedPipeServerProcessId(IntPtr Pipe, out long ClientProcessId);

        [DllImport("kernel32.dll", SetLastError = true)]
        static extern bool GetNamedPipeClientProcessId(IntPtr Pipe, out long ClientProcessId);

        [DllImport("VerifyPeer.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
        static extern uint VerifyPeer([In] UInt32 dwPid);
    }
}
