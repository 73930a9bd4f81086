// Stand-in for the maker's download service: starts DownloadServer on 127.0.0.1 over a folder ROOT/<version>/<file>.
// Usage: DownloadService.exe PORT ROOT [CLIENT_ID:CLIENT_SECRET ...]
using System;

namespace DownloadService
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            using (var server = new DownloadServer(args[1], int.Parse(args[0])))
            {
                for (var i = 2; i < args.Length; i++)
                {
                    var pair = args[i].Split(new[] { ':' }, 2);
                    server.Clients[pair[0]] = pair[1];
                }
                server.Start();
                Console.WriteLine("Download service stand-in on " + server.Url + " (Enter stops it; without a console it runs until killed)");
                if (Console.ReadLine() == null) System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            }
        }
    }
}
