/*
 * Hosts an off-screen CEF browser that runs the WebRTC relay page and hooks it into the client's
 * request handling. Initialize starts CEF once per process on its own thread and waits for it.
 * Open creates a browser bound to the relay engine, loads the embedded HTML and script, answers
 * "Enabled" once loaded and starts the TaltetraRelay watcher. If that process disappears, the
 * browser is disposed and reopened. POSTs from the page reach the static Route through the custom
 * scheme handler, and Shutdown ends CEF and waits for the relay process to exit.
 */
using System;
using System.IO;
using System.Reflection;
using System.Threading;
using CefSharp;
using CefSharp.OffScreen;
using log4net;
using EduPro.Client.RemoteControl;
using EdPro.Client;
using Client;
using Client.CloudBroadcast;
using Client.RemoteControl;
using GarneRo.Core;

namespace EduPro.Client.WebRtc
{
    public class WebRtcBrowser : IWebRtcBrowser, IClientRequestHandler
    {
        /// <summary>
        /// Set before CEF is started, so a failed start is not tried again in this process.
        /// </summary>
        private static bool _isCefInitialized;
        private ChromiumWebBrowser _browser;
        private readonly IWebRtcRelay _relayEngine;
        private readonly RemoteControlEngine _remoteControlEngine;
        private TaltetraRelayProcessWatcher _watcher;

        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private static readonly string AppDirectory = System.AppDomain.CurrentDomain.BaseDirectory;
        /// <summary>
        /// WaitForStart is set by the CEF thread once it has initialized or failed; WaitForExit
        /// holds that thread until Shutdown.
        /// </summary>
        private static readonly ManualResetEvent WaitForStart = new ManualResetEvent(false);
        private static readonly ManualResetEvent WaitForExit = new ManualResetEvent(false);

        /// <summary>
        /// Static so the scheme handler's static Route call can reach it; each new instance
        /// replaces the router set by the previous one.
        /// </summary>
        private static IPeerMessageRouter _router;
        
        public ThumbnailControlDispatcher ThumbnailControlDispatcher { get; }
        public RemoteControlDispatcher RemoteControlDispatcher { get; }

        public WebRtcBrowser(IConsoleChannel consoleChannel, IPeerMessageRouter router, ISessionProvider sessionProvider, ITokenAccessRightsRetriever accessRights)
        {
            _watcher = new TaltetraRelayProcessWatcher();
            _watcher.TaltetraRelayStopped += OnTaltetraRelayStopped;

            _router = router;
            _relayEngine = new WebRtcRelayEngine(new TimerWrapperFactory());
            // One session repository is shared by the remote-control dispatcher, the listener and
            // the thumbnail dispatcher.
            var sessionRepository = new RemoteControlSessionRepository();
            RemoteControlDispatcher = new RemoteControlDispatcher(sessionRepository, consoleChannel, sessionProvider, accessRights, new RemoteControlTokenStore());
            var remoteControlListener = new RemoteControlListener(_relayEngine, new DataUseageReporter(), sessionRepository);
            _remoteControlEngine = new RemoteControlEngine(_relayEngine, consoleChannel, remoteControlListener);

            ThumbnailControlDispatcher = new ThumbnailControlDispatcher(sessionRepository);
        }

        public static void Initialize()
        {
            if (!WebRtcToggle.IsWebRtcEnabled)
            {
                Log.Info("Initialize: WebRTC not enabled. No need to initialise CEF");
                return;
            }

            if (_isCefInitialized)
            {
                Log.Info("Initialize: CEF already initialised");
                return;
            }

            Log.Info("Initialize: Start initialising CEF");
            _isCefInitialized = true;

            var browserSubProcessPath = Path.Combine(AppDirectory, "TaltetraRelay.exe");
            var locales = Path.Combine(AppDirectory, "locales");

            Log.Info("Assembly paths: " + AppDirectory + ", " + locales + ", " + browserSubProcessPath);

            var settings = new CefSharp.CefSettings
            {
                IgnoreCertificateErrors = false,
                BrowserSubprocessPath = browserSubProcessPath,
                LocalesDirPath = locales,
                ResourcesDirPath = AppDirectory
            };
            settings.RegisterScheme(new CefCustomScheme
            {
                SchemeName = PeerMessageSchemeFactory.Scheme,
                DomainName = PeerMessageSchemeFactory.Domain,
                SchemeHandlerFactory = new PeerMessageSchemeFactory(),
                IsCorsEnabled = true,
                IsStandard = true,
            });
            // CEF stays on this dedicated thread until Shutdown; the caller blocks for at most a
            // minute and returns even if CEF has not signalled by then.
            var wt = new Thread(() => RunCef(settings));
            wt.Start();
            WaitForStart.WaitOne(TimeSpan.FromMinutes(1));
        }

        public static void Route(byte[] message)
        {
            if (_router != null)
            {
                _router.RouteToClient(message);
            }
            else
            {
                Log.Warn("Peer Message Router was null when attempting to route a message.");
            }
        }

        public static void Shutdown()
        {
            if (!WebRtcToggle.IsWebRtcEnabled)
            {
                return;
            }

            Log.Info("Shutdown started");

            // Releases the CEF thread to shut down, then polls once a second for up to 10 seconds
            // until no TaltetraRelay process remains; it does not wait for the CEF thread itself.
            WaitForExit.Set();
            WaitForTaltetraRelayExit();

            Log.Info("Shutdown finished");
        }

        private static void WaitForTaltetraRelayExit()
        {
            var start = DateTime.UtcNow;
            while (DateTime.UtcNow - start < TimeSpan.FromSeconds(10) &&
                   TaltetraRelayProcessWatcher.IsProcessRunning("TaltetraRelay"))
            {
                Thread.Sleep(TimeSpan.FromSeconds(1));
            }
        }

        private static void RunCef(CefSharp.CefSettings settings)
        {
            try
            {
                CefSharp.Cef.Initialize(settings, true, null);

                Log.Info("CEF initialized");

                WaitForStart.Set();

                // The thread waits here until Shutdown sets WaitForExit, then shuts CEF down from
                // the same thread that initialized it.
                WaitForExit.WaitOne();

                CefSharp.Cef.Shutdown();

                Log.Info("CEF shutdown");
            }
            catch (System.Exception ex)
            {
                Log.Error("RunCef: ", ex);
            }
            finally
            {
                // Setting WaitForStart on failure as well releases Initialize at once instead of
                // after the full minute.
                WaitForStart.Set();
            }
        }

        public IWebRtcRelay Open(IClientResponseTransmitter responder)
        {
            if (!WebRtcToggle.IsWebRtcEnabled)
            {
                return null;
            }

            Log.Info("Browser open");

            try
            {
                var browserSettings = new CefSharp.BrowserSettings
                {
                    WebSecurity = CefState.Disabled
                };

                // Starts with no address and without creating the browser automatically;
                // CreateBrowser below creates it after the handlers are attached, and the page
                // loads only once BrowserInitialized fires.
                var browser = new ChromiumWebBrowser("", browserSettings, null, false);
                // The page's JavaScript sees the relay engine as the "edpro" object.
                browser.RegisterJsObject("edpro", _relayEngine);

                browser.BrowserInitialized += (o, s) =>
                {
                    OnBrowserInitialized();
                };

                browser.LoadingStateChanged += (o, s) =>
                {
                    OnLoadingStateChanged(responder, s);
                };

                browser.ConsoleMessage += OnConsoleMessage;

                _browser = browser;

                browser.CreateBrowser(IntPtr.Zero);
                // Returns as soon as creation is requested; the "Enabled" response is sent later
                // from OnLoadingStateChanged.
                return _relayEngine;

            }
            catch (System.Exception ex)
            {
                Log.Error("Open: ", ex);
                return null;
            }
        }

        public void AddHandlersTo(IClientRequestPump pump) 
        {
            pump.AddRequestHandler("EnableWebRtc", EnableWebRtc);
            _relayEngine.AddHandlersTo(pump);
            _remoteControlEngine.AddHandlersTo(pump);
        }

        /// <summary>
        /// Writes the toggle file and initializes CEF; an already open browser is answered
        /// "Enabled" at once, otherwise Open answers after the page loads.
        /// </summary>
        private void EnableWebRtc(string data, IClientResponseTransmitter responder)
        {
            WebRtcToggle.EnableFeatureToggle();
            Initialize();
            if (_browser == null)
            {
                Open(responder);
            }
            else
            {
                responder.SendResponse("Enabled");
            }
        }

        public void Close(IWebRtcRelay relayEngine)
        {
            try
            {
                Log.Info("Close browser");

                // The old watcher is detached before Stop so a last check cannot restart the
                // browser, then replaced because a stopped watcher's timer is disposed.
                _watcher.TaltetraRelayStopped -= OnTaltetraRelayStopped;
                _watcher.Stop();
                _watcher = new TaltetraRelayProcessWatcher();
                _watcher.TaltetraRelayStopped += OnTaltetraRelayStopped;

                if (relayEngine != null)
                {
                    relayEngine.Dispose();
                }

                _browser?.Dispose();

                Log.Info("Browser closed");
            }
            catch (System.Exception ex)
            {
                Log.Error("Close: ", ex);
            }
        }

        /// <summary>
        /// Runs on the watcher's timer thread; the reopened browser reports to a
        /// StubClientResponder instead of a client's responder.
        /// </summary>
        private void OnTaltetraRelayStopped()
        {
            Log.Warn("TaltetraRelay.exe stopped. Restarting browser");

            Log.Info("Dispose browser");
            _browser.Dispose();

            Log.Info("Restart browser");
            Open(new StubClientResponder());
        }

        private void OnBrowserInitialized()
        {
            Log.Info("Browser initialized");
            var contents = ReadResource("Client.WebRtcRelay.html");
            var javascript = ReadResource("Client.WebRtcRelay.js");
            // The HTML is a format string whose {0} receives the script, so any other literal
            // brace in it must be written doubled.
            contents = string.Format(contents, javascript);
            _browser.LoadHtml(contents, "http://localhost/");
        }

        private void OnLoadingStateChanged(IClientResponseTransmitter responder, LoadingStateChangedEventArgs loadingStateChangedEventArgs)
        {
            Log.InfoFormat("Browser loading: {0}", loadingStateChangedEventArgs.IsLoading ? "loading..." : "loaded");
            // Each finished load answers "Enabled" and arms the watcher for its first check 15
            // seconds later.
            if (!loadingStateChangedEventArgs.IsLoading)
            {
                responder.SendResponse("Enabled");
                _watcher.Start();
            }
        }

        private void OnConsoleMessage(object sender, ConsoleMessageEventArgs args)
        {
            var message = args.Message;
            var line = args.Line;

            Log.InfoFormat("{0} : ({1})", message, line);
        }

        private string ReadResource(string resourceName)
        {
            // Names are manifest resource names in this assembly; a missing resource gives a null
            // stream, and the StreamReader constructor then throws.
            using (var stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName))
            using (var reader = new StreamReader(stream))
            {
                return reader.ReadToEnd();
            }
        }
    }
}
