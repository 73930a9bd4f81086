using System;
using System.Reflection;
using log4net;
using Microsoft.AspNet.SignalR.Client;

namespace DataBrokerClient.Client
{
    public class HeartRateMonitor : IHeartRateMonitor
    {
        private static readonly ILog Log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        private readonly ITimerWrapper _timer;
        public event Action HeartbeatFailed;

        private const int NoOfFailedAttemptsAllowed = 3;
        private int _attemptsRemaining = NoOfFailedAttemptsAllowed;
        private IHubProxyWrapper _proxy;
        private string _serverId;
        private IHubConnectionWrapper _connection;

        public HeartRateMonitor(ITimerWrapper timer)
        {
            _timer = timer;
            _timer.TimerExpired += TimerExpired;
        }

        public void Start(IHubProxyWrapper proxy, IHubConnectionWrapper connection, string serverId)
        {
            _serverId = serverId;
            _proxy = proxy;
            _connection = connection;
            _attemptsRemaining = NoOfFailedAttemptsAllowed;
            _timer.Start();
            Log.Info("Heartbeat started");
        }

        public void Stop()
        {
            _proxy = null;
            _timer.Stop();
            Log.Info("Heartbeat stopped");
        }

        public void ChangePeriodTo(TimeSpan period)
        {
            _timer.Stop();
            _timer.Period = period;
            _timer.Start();
            Log.InfoFormat("Heartbeat period changed to: {0}", period);
        }

        public void HeartbeatReceived(string receivedServerId)
        {
            if (receivedServerId != _serverId)
            {
                Log.WarnFormat("Received heartbeat response for: {0} ({1})", receivedServerId, _serverId);
            }
            _attemptsRemaining = NoOfFailedAttemptsAllowed;
        }

        private void TimerExpired()
        {
            if (_connection.State != ConnectionState.Connected)
            {
                HeartbeatedFailed();
                return;
            }
            _proxy?.Invoke("Heartbeat", _serverId);
            _attemptsRemaining--;
            if (_attemptsRemaining <= 0)
            {
                HeartbeatedFailed();
            }
        }

        private void HeartbeatedFailed()
        {
            Log.Warn("Heartbeat failure");
            Stop();
            HeartbeatFailed?.Invoke();
        }
    }
}
