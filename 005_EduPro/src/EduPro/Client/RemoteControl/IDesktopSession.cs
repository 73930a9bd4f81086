/*
 * One connection's desktop session. It holds an AES key and a screenshot size, sends big or little
 * pictures, paints a PictureData into the full image, attaches remote control clients, sends bytes
 * to the console, and can be paused, resumed or stopped.
 */
namespace EduPro.Client.RemoteControl
{
    public interface IDesktopSession
    {
        AesKey AesKey { get; set; }
        ScreenshotSize ScreenshotSize { get; set; }
        /// <summary>
        /// ConnectionId has no setter, unlike AesKey and ScreenshotSize, so callers cannot change
        /// it through this interface.
        /// </summary>
        string ConnectionId { get; }
        void SendBigPicture();
        void SendLittlePicture(PictureData pictureData);
        void PaintIntoFullImage(PictureData source);
        void AddRemoteControlClient(IRemoteControlClient client);
        void SendToConsole(byte[] buffer);
        void Stop();
        void Pause();
        void Resume();
        void SetThumbnailSize(ScreenshotSize size);
    }
}
