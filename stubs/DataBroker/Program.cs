// Stand-in for the maker's data broker: starts DataBrokerServer on 127.0.0.1 and calls connected clients from the
// console, one line each: SERVER_ID METHOD [JSON array of arguments], e.g.  srv1 PostData ["students",{"requestid":"1"}]
// Usage: DataBroker.exe PORT
using System;
using Newtonsoft.Json.Linq;

namespace DataBroker
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            using (var broker = new DataBrokerServer(int.Parse(args[0])))
            {
                Console.WriteLine($"Data broker stand-in on https://{broker.Address}:{broker.Port}/ (empty line stops it; without a console it runs until killed)");
                string line;
                while ((line = Console.ReadLine()) != "")
                {
                    if (line == null)
                        System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
                    var parts = line.Split(new[] { ' ' }, 3);
                    var callArgs = parts.Length > 2 ? JArray.Parse(parts[2]).ToObject<object[]>() : new object[0];
                    Console.WriteLine("Called {0} connection(s)", broker.Call(parts[0], parts[1], callArgs));
                }
            }
        }
    }
}
