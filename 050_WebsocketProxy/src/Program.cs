using Microsoft.Extensions.Logging;
using WebsocketProxy;
using WebsocketProxy.Configuration.Server;

// WebsocketProxy [settings file]: the settings file (appsettings.json beside the program by default)
// holds the ServerConfiguration: the server's address and port and the clients' listen prefix.
string settingsFile = args.Length > 0 ? args[0] : Path.Combine(AppContext.BaseDirectory, "appsettings.json");
using ILoggerFactory loggerFactory = LoggerFactory.Create(builder => builder.AddSimpleConsole(options => options.SingleLine = true));
ProxyServer proxyServer = new(loggerFactory, new ServerConfigurationProvider(settingsFile));
proxyServer.Start();

TaskCompletionSource stopped = new();
Console.CancelKeyPress += (_, e) => { e.Cancel = true; stopped.TrySetResult(); };
AppDomain.CurrentDomain.ProcessExit += (_, _) => stopped.TrySetResult();
await stopped.Task;
proxyServer.Stop();
