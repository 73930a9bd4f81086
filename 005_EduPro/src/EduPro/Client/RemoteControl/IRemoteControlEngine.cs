/*
 * Starts relaying the desktop to the given DesktopSendClient, a model from
 * GarneRo.Core.Messaging.Models.
 */
using GarneRo.Core.Messaging.Models;

namespace EduPro.Client.RemoteControl
{
    public interface IRemoteControlEngine
    {
        void StartDesktopRelay(DesktopSendClient desktopSendClient);
    }
}
