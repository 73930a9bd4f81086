using NorraTor.Comms.Connections;
using NorraTor.Comms.WebSockets;
using Microsoft.Extensions.Logging;
using System;
using System.Configuration;
using System.Threading;

namespace NorraTor.Comms
{
    internal static class Program
    {
        private static void Main(string[] args)
        {
            var host = ConfigurationManager.AppSettings["Host"] ?? "127.0.0.1";
            var port = int.Parse(args.Length > 0 ? args[0] : ConfigurationManager.AppSettings["Port"] ?? "8788");

            using (var loggerFactory = LoggerFactory.Create(builder => builder.AddSimpleConsole(o => o.SingleLine = true)))
            {
                var factory = new ConnectionManagerFactory(
                    loggerFactory.CreateLogger<ConnectionManager>(),
                    loggerFactory.CreateLogger<Connections.Client.ClientConnection>(),
                    loggerFactory.CreateLogger<Connections.Console.ConsoleProxyConnection>(),
                    loggerFactory.CreateLogger<Connections.Console.ConsoleProxyConnectionManager>());
                IWebSocketServer server = new WebSocketServer(loggerFactory.CreateLogger<WebSocketServer>(), factory, host, port);

                var stop = new ManualResetEventSlim();
                Console.CancelKeyPress += (sender, e) => { e.Cancel = true; stop.Set(); };

                server.Start().Wait();
                stop.Wait();
                server.Stop().Wait();
            }
        }
    }
}
