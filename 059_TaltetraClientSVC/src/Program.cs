using System;
using System.Configuration;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Threading;
using ApplicationDataDLL;
using Client;
using Client.CADAccess;
using Client.CloudBroadcast;
using Client.DeviceStats;
using Client.TabControl;
using EduPro.Client;
using EduPro.Client.WebRtc;
using GarneRo.Core;
using log4net;
using log4net.Config;

namespace TaltetraClientSVC
{
    /// <summary>
    /// The client agent (TaltetraClientSVC): creates the agent library's parts, joins them and runs until
    /// stdin closes or Ctrl-C.
    /// </summary>
    public static class Program
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public static int Main(string[] args)
        {
            BasicConfigurator.Configure();
            var settings = ConfigurationManager.AppSettings;

            var consoleChannel = new PipeConsoleChannel();
            var batchProcessor = new MessageBatchProcessor(new ActionMessageSender(consoleChannel.WritePipeMessage));
            consoleChannel.Batcher = new BatchMessageFilter(batchProcessor);
            var batchThread = new MessageBatchThread(batchProcessor);
            batchThread.Start();

            var server = new ServerLink(settings["ServerAddress"] ?? "127.0.0.1", int.TryParse(settings["ServerPort"], out var port) ? port : 0, settings["PreSharedKey"] ?? "");
            var requestPump = new ClientRequestAdapter();
            requestPump.WireUpSendMessage(message => server.Send(message) ? "" : null);
            server.MessageReceived += message => Dispatch(requestPump, message);

            var applicationData = new clsApplicationData();
            var router = new PeerMessageRouter();
            var accessRights = new TokenAccessRightsRetriever(new TokenValidatorFactory(), new ConsoleUserSearchFactory(applicationData));
            WebRtcBrowser.Initialize();
            var browser = new WebRtcBrowser(consoleChannel, router, new SessionProvider(), accessRights);
            browser.AddHandlersTo(requestPump);
            var broadcastDispatcher = new CloudBroadcastDispatcher(IPAddress.Loopback);
            broadcastDispatcher.Start();
            router.Register(Routing.RemoteControl, browser.RemoteControlDispatcher);
            router.Register(Routing.ThumbnailControl, browser.ThumbnailControlDispatcher);
            router.Register(Routing.BroadcastImage, broadcastDispatcher);
            var relay = browser.Open(new StubClientResponder());

            var deviceStats = new DeviceStatsReporter(new[] { new DeviceStorageSource(new DriveInfoFactory()) },
                new TimerWrapperFactory(), new MessageSender((message, wait, timeToWait, code) => server.Send(message) ? "" : null));
            deviceStats.Start();

            var cadAccess = new CadAccessDisabler(new CadAccessToggler(), new DelayedTaskExecutor());
            cadAccess.LoginFriendlyDisableCad(CadAccessBlockerConfigurationProvider.Config());

            var allowedApps = (settings["ApplicationBlock-AllowedApps"] ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            var applicationBlock = new ApplicationBlock((name, path) => allowedApps.Contains(name, StringComparer.OrdinalIgnoreCase));
            applicationBlock.Enable(allowedApps.Any());

            var keyboardBlocker = new KeyboardBlocker();
            var cloudBroadcast = new CloudBroadcastService(keyboardBlocker.HookKeyboard, keyboardBlocker.UnhookKeyboard);

            if (port > 0) server.Start();
            Log.InfoFormat("TaltetraClientSVC started: relay {0}:{1}, server {2}:{3}", broadcastDispatcher.LocalAddress, broadcastDispatcher.LocalRelayPort, settings["ServerAddress"], port);

            var stop = new ManualResetEvent(false);
            Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
            new Thread(() => { while (Console.In.ReadLine() != null) { } stop.Set(); }) { IsBackground = true }.Start();
            stop.WaitOne();

            Log.Info("TaltetraClientSVC stopping");
            server.Stop();
            cloudBroadcast.Stop();
            applicationBlock.Enable(false);
            cadAccess.AllowCad();
            deviceStats.Stop();
            browser.Close(relay);
            WebRtcBrowser.Shutdown();
            batchThread.Stop();
            return 0;
        }

        /// <summary>A server message "[console|]ClientRequest\u0001request\u0002json" goes to the request pump.</summary>
        public static bool Dispatch(ClientRequestAdapter requestPump, string message)
        {
            var start = message.IndexOf('\u0002');
            if (start < 0) return false;
            var header = message.Substring(0, start);
            header = header.Substring(header.IndexOf('|') + 1);
            var command = header.Split('\u0001');
            if (command[0] != "ClientRequest" || command.Length < 2) return false;
            requestPump.ProcessRequest(command, message.Substring(start + 1));
            return true;
        }
    }
}
