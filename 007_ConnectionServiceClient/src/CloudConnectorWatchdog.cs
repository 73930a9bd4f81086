/*
 * Keeps a cloud connector alive on a one-second timer. The connector is built, connected,
 * disconnected and rebuilt only inside TimerCallback, based on the _shouldBeConnected flag that
 * ConnectIfRequired and DisconnectIfRequired set. Two countdowns drive it. One triggers a
 * heartbeat send every HeartBeatPeriod ticks. The other expires the connection unless a
 * "HeartbeatResponse" message, routed through the request bindings to HeartbeatReceived, resets
 * it. An expired countdown alternates between disconnecting, with a ReconnectTime pause, and
 * building a fresh connector through the factory.
 */
using System;
using System.Reflection;
using System.Threading;
using log4net;

namespace ConnectionServiceClient
{
    /***************************************************
     * The Cloud Connector connects to the cloud over *
     * a SignalR connection.                          *
     *                                                *
     * A SignalR connection can hang and still report *
     * that it is still connected.                    *
     *                                                *
     * To workaround this every 60seconds we send a   *
     * heartbeat request to the cloud connection.     *
     * If we don't receive a response in 2.5 mins we  *
     * close the connection, wait 30 seconds and      *
     * re-open it.                                    *
     ***************************************************/
    public class CloudConnectorWatchdog
    {
        /// <summary>
        /// All three values are counted in timer ticks, and the timer ticks once per second.
        /// </summary>
        private const int HeartBeatPeriod = 60;
        private const int HeartBeatTimeout = 150;
        private const int ReconnectTime = 30;

        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod()?.DeclaringType);
        
        private readonly ICloudConnectorFactory _cloudConnectorFactory;
        private readonly Action<ICloudConnector> _registerServerEventsAction;
        private readonly Timer _tickTimer;
        private readonly RequestBindings _requestBindings;

        private ICloudConnector _cloudConnector = null;
        private bool _shouldBeConnected;
        private int _secondsToSendHeartbeat = HeartBeatPeriod;
        /// <summary>
        /// Starts at 0, so the first tick after ConnectIfRequired goes to -1 and connects at once.
        /// </summary>
        public int _secondsToHeartbeatTimeout;

        public ICloudConnector GetCloudConnector()
        {
            return _cloudConnector;
        }

        public CloudConnectorWatchdog(RequestBindings requestBindings,
            ICloudConnectorFactory cloudConnectorFactory,
            Action<ICloudConnector> registerServerEventsAction)
        {
            _requestBindings = requestBindings;
            _cloudConnectorFactory = cloudConnectorFactory;
            _registerServerEventsAction = registerServerEventsAction;
            _shouldBeConnected = false;
            // Registers the heartbeat reply handler before the timer starts. With no bindings
            // (null) heartbeat replies are never received, and each connection times out after
            // HeartBeatTimeout ticks.
            _requestBindings?.OnWithNoResponse<string>("HeartbeatResponse", HeartbeatReceived);
            // A due time of 0 and a period of 1000 ms give one callback per second, starting
            // immediately.
            _tickTimer = new Timer(TimerCallback, null, 0, 1000);
        }

        public void TimerCallback(Object state)
        {
            if (_shouldBeConnected)
            {
                // Example: with the period at 60, a heartbeat goes out on the 60th connected tick,
                // and the counter resets to 60.
                _secondsToSendHeartbeat--;
                if (_secondsToSendHeartbeat <= 0)
                {
                    Log.Info("CloudConnector watchdog Time to send heartbeat.");
                    SendHeartbeat();
                    _secondsToSendHeartbeat = HeartBeatPeriod;
                }

                // A connector that reports RequiresRestart, for example after its SignalR
                // connection closed, has its timeout forced to 0. The decrement below then takes
                // it negative, and it is disconnected on this same tick.
                if (_cloudConnector != null
                    && _cloudConnector.Status.StatusCode == StatusCode.RequiresRestart)
                {
                    Log.Error("CloudConnector connectionService client requires a restart");
                    _secondsToHeartbeatTimeout = 0;
                }

                _secondsToHeartbeatTimeout--;
                if (_secondsToHeartbeatTimeout <= 0)
                {
                    Log.Info("CloudConnector Watchdog Heartbeat timeout expired.");
                    // Expiry alternates. With a live connector it disposes it and waits
                    // ReconnectTime (30) ticks. When that pause expires the connector is null, so
                    // a new one is built and given HeartBeatTimeout (150) ticks to answer a
                    // heartbeat.
                    if (_cloudConnector != null)
                    {
                        Log.Info("CloudConnector Watchdog Disconnecting");
                        Disconnect();
                        _secondsToSendHeartbeat = HeartBeatPeriod;
                        _secondsToHeartbeatTimeout = ReconnectTime;
                    }
                    else
                    {
                        Log.Info("CloudConnector Watchdog connecting");
                        Connect();
                        _secondsToSendHeartbeat = HeartBeatPeriod;
                        _secondsToHeartbeatTimeout = HeartBeatTimeout;
                    }
                }
            }
            else if (_cloudConnector != null)
            {
                Log.Info("CloudConnector Watchdog Disconnection requested");
                _cloudConnector.Dispose();
                _cloudConnector = null;
            }
        }

        private void SendHeartbeat()
        {
            // Skips sending while the connector is absent or not yet Connected, so heartbeats
            // during a connection attempt are not sent.
            if (_cloudConnector == null || !_cloudConnector.IsConnected)
            {
                Log.Info("CloudConnector Trying to send heartbeat when not connected - Ignoring request.");
                return;
            }

            try
            {
                _cloudConnector?.SendHeartbeat();
            }
            catch (Exception e)
            {
                Log.InfoFormat("CloudConnector Sending heartbeat threw an exception: {0}", e);
            }
        }

        public void HeartbeatReceived(string licencekey)
        {
            Log.Info("CloudConnector Heartbeat response received");
            // Any heartbeat reply pushes the timeout back to 150 ticks. The licence key argument
            // is not used.
            _secondsToHeartbeatTimeout = HeartBeatTimeout;
        }

        public void ConnectIfRequired()
        {
            Log.InfoFormat("CloudConnector Connect If Required");
            // Only sets the flag; the actual connect happens on a later timer tick.
            _shouldBeConnected = true;
        }

        public void DisconnectIfRequired()
        {
            Log.InfoFormat("CloudConnector Disconnect If Required");
            _shouldBeConnected = false;
        }

        private void Connect() {
            // If a connector still exists it is disposed and Connect returns without building a
            // new one. The caller still resets the timeout, so the next expiry builds a fresh
            // connector.
            if(_cloudConnector != null) {
                Log.InfoFormat("CloudConnector Called Connect When connecter Exists - deleting it.");
                _cloudConnector.Dispose();
                _cloudConnector = null;
                return;
            }

            try
            {
                _cloudConnector = _cloudConnectorFactory.Build();
                // Server-event registration runs on the new connector before Connect, so handlers
                // are in place when it starts. If Build or registration throws, the exception is
                // only logged, and any connector already assigned is kept for the next expiry to
                // dispose.
                _registerServerEventsAction(_cloudConnector);
                _cloudConnector.Connect();
            }
            catch (Exception e)
            {
                Log.ErrorFormat("CloudConnector Connecting threw an exception: {0}", e);
            }
        }

        private void Disconnect() {
            if(_cloudConnector == null) {
                Log.InfoFormat("CloudConnector Called Disonnect When connecter doesn't exist.");
                return;
            }

            _cloudConnector.Dispose();
            _cloudConnector = null;
        }
    }
}
