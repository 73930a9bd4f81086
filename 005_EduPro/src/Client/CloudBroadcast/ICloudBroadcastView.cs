using System;

namespace Client.CloudBroadcast
{
    public interface ICloudBroadcastView
    {
        void Show();
        void Close();
        void Invoke(Action action);
    }

    public interface ICloudBroadcastViewFactory
    {
        ICloudBroadcastView BuildView(ICloudBroadcastSession session);
    }
}
