using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;

namespace Product.Tests.ServerCore
{
    // The server core's files in the test program's folder (one server per process): the named files under Data (or
    // full paths) and config.json are kept when a test starts and put back, or deleted, when it ends.
    internal sealed class ServerCoreFiles : IDisposable
    {
        public static readonly string BaseDirectory = AppDomain.CurrentDomain.BaseDirectory;
        public static readonly string DataFolder = Path.Combine(BaseDirectory, "Data");
        public static readonly string ConfigFile = Path.Combine(BaseDirectory, "config.json");
        private readonly string[] _files;
        private readonly Dictionary<string, byte[]> _kept;

        public ServerCoreFiles(params string[] files)
        {
            _files = files.Select(f => Path.Combine(DataFolder, f)).Concat(new[] { ConfigFile }).ToArray();
            _kept = _files.Where(File.Exists).ToDictionary(f => f, File.ReadAllBytes);
        }

        public void DeleteAll() => _files.ToList().ForEach(File.Delete);

        /// <summary>A port on this machine that nothing listens on.</summary>
        public static int ClosedPort()
        {
            var listener = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public void Dispose()
        {
            foreach (var file in _files)
                if (_kept.TryGetValue(file, out var content)) File.WriteAllBytes(file, content); else File.Delete(file);
        }
    }
}
