using System.Threading;

namespace Client.CloudBroadcast
{
    internal class CloudBroadcastViewFactory : ICloudBroadcastViewFactory
    {
        public ICloudBroadcastView BuildView(ICloudBroadcastSession session)
        {
            var view = new CloudBroadcastView(session);
            SynchronizationContext.Current.Post(o => { view.Show(); }, this);
            return view;
        }
    }
}
