// Stand-in for the maker's licensing server: starts LicensingServer on 127.0.0.1.
// Usage: LicensingService.exe PORT [CLIENT_ID:CLIENT_SECRET ...]
using System;

namespace LicensingService
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            using (var server = new LicensingServer(int.Parse(args[0])))
            {
                for (var i = 1; i < args.Length; i++)
                {
                    var pair = args[i].Split(new[] { ':' }, 2);
                    server.Clients[pair[0]] = pair[1];
                }
                server.Start();
                Console.WriteLine("Licensing stand-in (refuses every licence) on " + server.Url + " (Enter stops it; without a console it runs until killed)");
                if (Console.ReadLine() == null) System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            }
        }
    }
}
