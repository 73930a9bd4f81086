using System;
using System.Net;

namespace Client.CloudBroadcast
{
    public class CloudBroadcastService
    {
        public string CurrentSessionId => _cloudBroadcastSession?.Id ?? "";

        private readonly Action _startInputBlock;
        private readonly Action _stopInputBlock;
        private readonly ICloudBroadcastSessionFactory _sessionFactory;
        private readonly ICloudBroadcastViewFactory _viewFactory;
        private ICloudBroadcastSession _cloudBroadcastSession;
        private ICloudBroadcastView _cloudBroadcastView;

        public CloudBroadcastService(Action startInputBlock, Action stopInputBlock)
            : this(new CloudBroadcastSessionFactory(), new CloudBroadcastViewFactory())
        {
            _startInputBlock = startInputBlock;
            _stopInputBlock = stopInputBlock;
        }

        public CloudBroadcastService(ICloudBroadcastSessionFactory sessionFactory,
            ICloudBroadcastViewFactory viewFactory)
        {
            _sessionFactory = sessionFactory;
            _viewFactory = viewFactory;
        }

        public void Start(IPEndPoint endpoint, string sessionId)
        {
            CloseViewAndStopSession();
            _cloudBroadcastSession = _sessionFactory.Connect(endpoint, sessionId, Stop);
            _cloudBroadcastView = _viewFactory.BuildView(_cloudBroadcastSession);
            _cloudBroadcastView.Show();
            _cloudBroadcastView.Invoke(_startInputBlock);
        }

        public void Stop()
        {
            _cloudBroadcastView?.Invoke(_stopInputBlock);
            CloseViewAndStopSession();
        }

        private void CloseViewAndStopSession()
        {
            _cloudBroadcastView?.Close();
            _cloudBroadcastSession?.Stop();
        }
    }
}
