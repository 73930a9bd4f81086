using WebsocketProxy.Comms.MessagePayloads;
using WebsocketProxy.DTO;

namespace WebsocketProxy.Comms.EdProConsole;

public interface IEdProConsoleConnectionsManager
{
    void ConnectToConsole(DesktopSend desktopSend);
    bool SendThumbnail(EdProThumbnail thumbnail);
}
