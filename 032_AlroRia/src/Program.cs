/*
 * Runs a web endpoint and a server as one process, either under the Windows service control
 * manager or, with a debug flag, directly from the console. Start runs the endpoint and then hands
 * that same endpoint to the server. Stop reverses this order, stopping the server before the
 * endpoint is disposed.
 */
using System;
using System.Linq;
using System.ServiceProcess;
using System.Threading.Tasks;
using log4net;
using CyviVik;
using Server;
using WindowsApi;
using Web;

namespace AlroRia
{
    public static class Program
    {
        private const string ServiceName = "AlroRia";
        private static readonly ILog Logger = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        private static readonly WebEndpoint Endpoint = new WebEndpoint();

        public static void Main(string[] args)
        {
            // Debug mode skips the service host; Task.Delay(-1) never completes, so the process
            // stays up until it is killed.
            if (args.Contains("--i-am-debugging"))
            {
                Start(args);
                Task.Delay(-1).Wait();
                Stop();
            }

            using (var service = new Service())
                ServiceBase.Run(service);
        }

        private static void Start(string[] args)
        {
            Logger.Info("Starting server");

            // A failing endpoint is only logged, so the server still starts with the same endpoint
            // instance.
            try { Endpoint.Run(); }
            catch (Exception ex)
            {
                Logger.ErrorFormat("Unable to run endpoint: {0}", ex);
            }
            StartTaltetraServer();
        }

        private static void StartTaltetraServer()
        {
            TaltetraServerInstance.TaltetraServer.StartNow(ServiceName, Endpoint);
        }

        private static void Stop()
        {
            Logger.Info("Stopping server");
            // The server is stopped first because it was started with Endpoint, which is disposed
            // next.
            StopTaltetraServer();

            Endpoint.Dispose();
        }

        private static void StopTaltetraServer()
        {
            TaltetraServerInstance.TaltetraServer.StopNow();
        }

        private class Service : ServiceBase
        {
            public Service()
            {
                ServiceName = Program.ServiceName;
            }

            protected override void OnStart(string[] args)
            {
                AppDomain.CurrentDomain.UnhandledException += UnhandledExceptionHandler;

                // Start-pending with a 100000 ms wait hint tells the service manager to wait that
                // long while Program.Start runs.
                Advapi32.ServiceStatus serviceStatus = new Advapi32.ServiceStatus
                {
                    dwCurrentState = Advapi32.ServiceState.ServiceStartPending,
                    dwWaitHint = 100000
                };
                Advapi32.SetServiceStatus(ServiceHandle, ref serviceStatus);

                Program.Start(args);

                serviceStatus.dwCurrentState = Advapi32.ServiceState.ServiceRunning;

                Advapi32.SetServiceStatus(ServiceHandle, ref serviceStatus);
            }

            static void UnhandledExceptionHandler(object sender, UnhandledExceptionEventArgs e)
            {
                try
                {
                    // A null ExceptionObject casts to null and takes the else branch, while a
                    // non-Exception object makes the cast throw into the catch below.
                    var exception = (Exception) e.ExceptionObject;

                    if (exception != null)
                        Logger.Error("UnhandledExceptionHandler caught exception", exception);
                    else
                        Logger.Error("UnhandledExceptionHandler unknown exception caught");
                }
                catch (Exception)
                {
                    Logger.Error("UnhandledExceptionHandler unknown exception caught");
                }
            }

            protected override void OnStop()
            {
                Program.Stop();
            }
        }
    }
}
