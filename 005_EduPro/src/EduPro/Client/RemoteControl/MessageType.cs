/*
 * Codes for picture, connection id and keyboard messages; their values are explicit, so reordering
 * the members does not change them.
 */
namespace EduPro.Client.RemoteControl
{
    public enum MessageType
    {
        PictureData = 1847,
        ConnectionId = 1870,
        KeyboardMessage = 1852
    }
}
